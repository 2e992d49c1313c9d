' Deletes a configured range of content from a mail message's plain-text, HTML and RTF bodies,
' with a separate start/end pair for each body. PerformAction runs all three body handlers, and
' the message counts as changed if any of them cuts something. Text and RTF are cut by plain
' marker search. For HTML, the handler first tries to match the markers as elements in a parsed
' tree and then falls back to a string search that understands simple tag-wrapped markers. When
' AboveForwardLine is set, only the part above the forward line is searched, and the forwarded
' part is appended back afterwards. Attachments used only by the removed HTML, including inline
' images whose content id vanishes from the body, are removed with it.
Imports System.IO
Imports System.Runtime.Serialization
Imports System.Text.RegularExpressions
Imports System.Web
Imports GALVENO.MailPolicy.Core.Logging
Imports HtmlAgilityPack

<Serializable(), DataContract()>
Public Class DeleteRangeAction
    Inherits Action

    ''' <summary>
    ''' One logger shared by every instance, used for debug traces of the search and deletion steps.
    ''' </summary>
    Private Shared ReadOnly Log As ILogger = LogManager.GetLogger("DeleteRangeAction")

    ''' <summary>
    ''' Start/end markers for the plain-text body; both markers are removed together with everything
    ''' between them.
    ''' </summary>
    <DataMember()> Public Property TextRange As New TextRange
    ''' <summary>
    ''' Start/end markers for the HTML body; each may be plain text or a single element with text,
    ''' such as "&lt;b&gt;Notice&lt;/b&gt;".
    ''' </summary>
    <DataMember()> Public Property HtmlRange As New TextRange
    ''' <summary>
    ''' Start/end markers searched in the RTF body's rendered text, not in the raw RTF markup.
    ''' </summary>
    <DataMember()> Public Property RtfRange As New TextRange
    ''' <summary>
    ''' When True, the text and HTML handlers split the body at the forward line and search only the
    ''' part above it.
    ''' </summary>
    <DataMember()> Public Property AboveForwardLine As Boolean = False

    Public Overrides ReadOnly Property IsContentRelated() As Boolean
        Get
            ' The action edits body content, so it is reported as content related.
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property IsRecipientRelated() As Boolean
        Get
            ' The action never changes recipients.
            Return False
        End Get
    End Property

    Public Overrides Function PerformAction(context As IRuleContext) As GALVENO.MailPolicy.Core.ActionResult
        ' Stays False; it only seeds the combined condition below.
        Dim result As Boolean = False

        ' A read-only context is left untouched, and none of the three handlers runs.
        If (context.ReadOnly) Then
            Return ActionResult.Nothing
        End If

        ' The non-short-circuit Or makes all three handlers run even after one succeeds, so each
        ' body gets its own deletion. If any handler returns True, the result is MessageChanged.
        Return (CInt(IIf(result Or DeleteTextRange(context) Or DeleteHtmlRange(context) Or DeleteRtfRange(context), ActionResult.MessageChanged, ActionResult.Nothing)))
    End Function

    Public Overrides ReadOnly Property IsEmpty() As Boolean
        Get
            ' Reports the action as empty as soon as any one of the three ranges is empty, not
            ' only when all are.
            Return (TextRange.IsEmpty(_TextRange) Or TextRange.IsEmpty(_HtmlRange) Or TextRange.IsEmpty(_RtfRange))
        End Get
    End Property

    ''' <summary>
    ''' Cuts the text from the start marker through the end marker, both included, using
    ''' case-insensitive ordinal search. Returns False without changes when the body is empty or
    ''' either marker is missing.
    ''' </summary>
    Public Function DeleteTextRange(context As IRuleContext) As Boolean
        Dim s As String = context.Message.TxtBody
        Dim fwdTxt As String = Nothing

        ' s is passed as both the source and the output of the split, so after the call it holds
        ' only the part above the forward line. fwdTxt receives the forwarded part.
        If AboveForwardLine Then
            Log.Debug("Searching above forward line only for delete range")

            'Split the original message into the part above the forward line and the forwarded part
            MessageHelper.SplitTxtMessageByForwardLine(s, s, fwdTxt, DisclaimerHelper.GetForwardLineSettings(context), DisclaimerHelper.GetTxtForwardLines(context), context.MessageReport)
        End If

        ' An empty body, or an empty part above the forward line, yields no change.
        If String.IsNullOrEmpty(s) Then
            Return False
        Else
            context.MessageReport.Info(My.Resources.MessageHasPlainTextBody)
            Log.Debug(String.Format("Searching text body for specified range. Start: ""{0}"". End: ""{1}""", TextRange.Start, TextRange.End))


            Dim buf As String = s
            ' The first occurrence of the start marker wins; later occurrences are never
            ' considered.
            Dim start As Integer = buf.IndexOf(TextRange.Start, StringComparison.OrdinalIgnoreCase)
            If (start < 0) Then
                context.MessageReport.Info("start ""{0}"" not found", TextRange.Start)
                context.MessageReport.Info(My.Resources.RangeNotFoundInPlainTextBody, TextRange.Start, TextRange.End)
                Return False
            Else
                context.MessageReport.Info("start ""{0}"" found", TextRange.Start)
            End If

            ' The search starts after the start marker, so an end text equal to the start
            ' text does not match the start marker itself.
            Dim [end] As Integer = buf.IndexOf(TextRange.End, start + TextRange.Start.Length, StringComparison.OrdinalIgnoreCase)

            ' Without an end marker after the start marker, nothing is cut, even though the start
            ' was found.
            If ([end] < 0) Then
                context.MessageReport.Info("end ""{0}"" not found", TextRange.End)
                context.MessageReport.Info(My.Resources.RangeNotFoundInPlainTextBody, TextRange.Start, TextRange.End)
                Return False
            End If

            Log.Debug(String.Format("Start index: {0}. End index: {1}", start, [end]))
            Log.Debug(String.Format("Deleting text range from position {0} to {1}", start, [end]))

            ' A CRLF right after the end marker is dropped too, but only when the last
            ' case-sensitive occurrence of end plus CRLF is this match. Example:
            ' "Hi\r\n--start--\r\nad\r\n--end--\r\nBye" gives start 4 and end 19, so the kept tail
            ' begins at 19+7+2=28 and the result is "Hi\r\nBye".
            If buf.LastIndexOf(TextRange.End & vbCrLf) = [end] Then
                s = buf.Substring(0, start) & buf.Substring([end] + (TextRange.End & vbCrLf).Length)
            Else
                s = buf.Substring(0, start) & buf.Substring([end] + TextRange.End.Length)
            End If

            ' The forwarded part split off above is appended back unchanged, so only the upper
            ' part is edited.
            If fwdTxt Is Nothing Then
                context.Message.TxtBody = s
            Else
                context.Message.TxtBody = s & fwdTxt
            End If

            ' Start and end in the report are character positions in the searched text, and end is
            ' where the end marker begins.
            context.MessageReport.Info(My.Resources.RangeDeletedPlainTextBody, start, [end])
            Return True
        End If

    End Function

    ''' <summary>
    ''' A RichTextBox renders the RTF, so the markers are matched against visible text. The RTF on
    ''' either side of the range is then copied out through selections and joined.
    ''' </summary>
    Public Function DeleteRtfRange(context As IRuleContext) As Boolean
        Using rtb As New System.Windows.Forms.RichTextBox()
            ' Raw RTF bytes take precedence over the RtfBody string when the property exists. They
            ' are copied into a stream positioned at 0 so LoadFile reads them from the beginning.
            If context.Message.Properties.ContainsProperty("RtfBodyRaw", False) Then
                Using s As New MemoryStream()
                    Dim arr As Byte() = context.Message.Properties.GetPropertyAs(Of Byte())("RtfBodyRaw", False)

                    s.Write(arr, 0, arr.Length)
                    s.Position = 0
                    rtb.LoadFile(s, System.Windows.Forms.RichTextBoxStreamType.RichText)

                End Using

            Else
                rtb.Rtf = context.Message.RtfBody

            End If
            ' The search runs on rtb.Text, the plain rendering, so markers split by formatting
            ' codes in the raw RTF are still found.
            Dim start As Integer = rtb.Text.IndexOf(RtfRange.Start, StringComparison.OrdinalIgnoreCase)
            If start < 0 Then
                context.MessageReport.Info(My.Resources.RangeNotFoundRtfBody, RtfRange.Start, RtfRange.End)
                Return False
            End If

            ' The end search begins after the start marker, so an end marker equal to the start
            ' marker cannot match the same text.
            Dim [end] As Integer = rtb.Text.IndexOf(RtfRange.End, start + RtfRange.Start.Length, StringComparison.OrdinalIgnoreCase)
            If [end] < 0 Then
                context.MessageReport.Info(My.Resources.RangeNotFoundRtfBody, RtfRange.Start, RtfRange.End)
                Return False
            Else
                ' end now points just past the end marker, making it the first kept character
                ' after the range.
                [end] += RtfRange.End.Length
            End If

            Log.Debug(String.Format("Start index: {0}. End index: {1}", start, [end]))
            ' Selecting 0..start copies everything before the start marker as RTF. The second
            ' selection copies from just after the end marker to the end of the text.
            rtb.SelectionStart = 0
            rtb.SelectionLength = start

            Dim rtf1 As String = rtb.SelectedRtf

            rtb.SelectionStart = [end]
            rtb.SelectionLength = rtb.Text.Length - [end]

            Dim rtf2 As String = rtb.SelectedRtf
            ' RtfHelper.RtfConcat joins the two RTF fragments; both markers and the text between
            ' them are left out.
            context.Message.RtfBody = RtfHelper.RtfConcat(rtf1, rtf2)


            context.MessageReport.Info(My.Resources.RangeDeletedRtfBody, start, [end])
            Return True


        End Using
    End Function

    ''' <summary>
    ''' Collects every "&lt;...&gt;" substring in order and ignores text outside tags. A "&lt;"
    ''' restarts the pending tag. Example: "&lt;b&gt;Hi&lt;/b&gt;" gives "&lt;b&gt;" and
    ''' "&lt;/b&gt;".
    ''' </summary>
    Private Function GetTags(value As String) As List(Of String)
        Dim result As New List(Of String)
        Dim tmp As String = String.Empty
        For Each ch As Char In value
            If ch = "<" Then
                tmp = ch
            ElseIf ch = ">" Then
                tmp += ch
                result.Add(tmp)
                tmp = String.Empty
            ElseIf Not String.IsNullOrEmpty(tmp) Then
                tmp += ch
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Lowercases the input and each search string, then removes or replaces each search string in
    ''' turn. The result is always lowercase, so it is only fit for case-insensitive comparison.
    ''' </summary>
    Private Function Replace(value As String, replaceOld As IEnumerable(Of String), replaceNew As String) As String
        Dim result As String = value.ToLower()
        For Each s As String In replaceOld
            result = result.Replace(s.ToLower, replaceNew)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Keeps only the characters outside "&lt;...&gt;" tags. Example: "a&lt;i&gt;b&lt;/i&gt;c"
    ''' becomes "abc".
    ''' </summary>
    Private Function ReplaceTags(value As String) As String
        Dim result As String = String.Empty
        Dim tmp As String = String.Empty
        For Each ch As Char In value
            If ch = "<" Then
                tmp = ch
            ElseIf ch = ">" Then
                tmp += ch
                tmp = String.Empty
            ElseIf String.IsNullOrEmpty(tmp) Then
                result += ch
            End If
        Next
        Return result
    End Function
    ''' <summary>
    ''' HtmlAgilityPack's SelectNodes returns Nothing when nothing matches; this turns that into an
    ''' empty sequence so the LINQ filters can run.
    ''' </summary>
    Public Shared Function SafeNodeCollection(coll As HtmlNodeCollection) As IEnumerable(Of HtmlNode)
        If coll Is Nothing Then Return New List(Of HtmlNode)()
        Return coll.Cast(Of HtmlNode)
    End Function

    ''' <summary>
    ''' Appends all descendants of node in depth-first pre-order; node itself is not added.
    ''' </summary>
    Public Sub GetAllNodes(node As HtmlNode, list As List(Of HtmlNode))
        For Each subNode As HtmlNode In node.ChildNodes
            list.Add(subNode)
            GetAllNodes(subNode, list)
        Next
    End Sub

    ''' <summary>
    ''' Tree-based deletion limited to the HTML above the forward line. beforeFwd and fromFwd are
    ''' rejoined around a unique marker element so one parsed tree shows where the boundary lies.
    ''' Both markers must match after the marker element, by source line and column. The saved tree
    ''' replaces the whole HTML body.
    ''' </summary>
    Public Function DeleteHtmlTagRangeAboveForwardLine(beforeFwd As String, fromFwd As String, context As IRuleContext) As Boolean
        Dim startDoc As New HtmlDocument
        startDoc.LoadHtml(HtmlRange.Start)

        Dim endDoc As New HtmlDocument
        endDoc.LoadHtml(HtmlRange.End)

        ' Both patterns must parse as one element holding only text; otherwise the caller falls
        ' back to string search.
        If Not IsValidHtml(startDoc) OrElse Not IsValidHtml(endDoc) Then
            Return False
        End If

        context.MessageReport.Info("Trying find range by tags in html structure above forward line")


        Dim complexHtml As New HtmlDocument
        ' A fresh Guid in the marker's content keeps it from matching anything already in the
        ' message.
        Dim guidFwd As String = $"<forwardLine>{Guid.NewGuid()}</forwardLine>"
        Dim docFwdLineGuid As New HtmlDocument
        docFwdLineGuid.LoadHtml(guidFwd)

        complexHtml.LoadHtml(beforeFwd & guidFwd & fromFwd)

        ' Candidates are elements with the pattern's tag name whose trimmed inner text, with
        ' newlines removed, equals the pattern text, ignoring case.
        Dim nodesStart As List(Of HtmlNode) = SafeNodeCollection(complexHtml.DocumentNode.SelectNodes($".//{DocTag(startDoc)}")).Where(Function(f) String.Compare(NodeContent(f), DocContent(startDoc).Trim(), True) = 0).ToList()
        Dim nodesEnd As List(Of HtmlNode) = SafeNodeCollection(complexHtml.DocumentNode.SelectNodes($".//{DocTag(endDoc)}")).Where(Function(f) String.Compare(NodeContent(f), DocContent(endDoc).Trim(), True) = 0).ToList()

        ' First expects the marker element to be present in the joined document.
        Dim nodeFwdLineStart = SafeNodeCollection(complexHtml.DocumentNode.SelectNodes($".//{DocTag(docFwdLineGuid)}")).Where(Function(f) String.Compare(NodeContent(f), DocContent(docFwdLineGuid).Trim(), True) = 0).First


        If nodesStart.Count = 0 Then
            context.MessageReport.Info("Start tag <{0}> with content ""{1}"" not found", DocTag(startDoc), DocContent(startDoc))
            Return False
        End If

        If nodesEnd.Count = 0 Then
            context.MessageReport.Info("End tag <{0}> with content ""{1}"" not found", DocTag(endDoc), DocContent(endDoc))
            Return False
        End If

        Dim nodesDeleteStart As New List(Of HtmlNode)
        Dim foundParents As New List(Of HtmlNode)
        Dim allNodes As New List(Of HtmlNode)
        ' A flattened list of every node, searched below for nodes positioned between a chosen
        ' start and end node.
        GetAllNodes(complexHtml.DocumentNode, allNodes)

        ' Pairs are tried in document order, and the outer and inner loops both stop once the
        ' first usable pair has produced nodes to delete.
        For indexStart As Integer = 0 To nodesStart.Count - 1
            If nodesDeleteStart.Count > 0 Then
                Exit For
            End If

            For indexEnd As Integer = 0 To nodesEnd.Count - 1
                If nodesDeleteStart.Count > 0 Then
                    Exit For
                End If

                Dim nodeStart As HtmlNode = nodesStart(indexStart)
                Dim nodeEnd As HtmlNode = nodesEnd(indexEnd)

                ' These four checks skip any pair in which either node begins after the
                ' forward-line marker, by line and then column.
                If nodeStart.Line > nodeFwdLineStart.Line Then
                    Continue For
                End If

                If nodeStart.Line = nodeFwdLineStart.Line AndAlso nodeStart.LinePosition > nodeFwdLineStart.LinePosition Then
                    Continue For
                End If

                If nodeEnd.Line > nodeFwdLineStart.Line Then
                    Continue For
                End If

                If nodeEnd.Line = nodeFwdLineStart.Line AndAlso nodeEnd.LinePosition > nodeFwdLineStart.LinePosition Then
                    Continue For
                End If


                ' A pair needs two distinct nodes, with the start node beginning no later than the
                ' end node.
                If nodeStart Is nodeEnd Then Continue For
                If nodeStart.Line > nodeEnd.Line Then Continue For
                If nodeStart.Line = nodeEnd.Line AndAlso nodeStart.LinePosition > nodeEnd.LinePosition Then Continue For

                ' Nodes from an already tried pair are not reused in a later pair.
                If foundParents.Contains(nodeStart) OrElse foundParents.Contains(nodeEnd) Then Continue For

                ' Collects each node, other than the two matched nodes, whose start position lies
                ' between nodeStart's start and nodeEnd's start.
                For Each node As HtmlNode In allNodes
                    If node Is nodeStart OrElse node Is nodeEnd Then Continue For

                    If node.Line < nodeStart.Line Then Continue For
                    If node.Line = nodeStart.Line AndAlso node.LinePosition < nodeStart.LinePosition Then Continue For

                    If node.Line > nodeEnd.Line Then Continue For
                    If node.Line = nodeEnd.Line AndAlso node.LinePosition > nodeEnd.LinePosition Then Continue For

                    Dim nextNode = node.ParentNode.ChildNodes.Cast(Of HtmlNode).SkipWhile(Function(f) Not f Is node).Skip(1).FirstOrDefault()
                    ' A node qualifies only if it has no next sibling or its next sibling begins
                    ' no later than nodeEnd. Example: a div that starts inside the range and
                    ' contains the end node has a next sibling after the end, so it is kept.
                    If nextNode Is Nothing OrElse (nextNode.Line <= nodeEnd.Line AndAlso (nextNode.Line <> nodeEnd.Line OrElse nextNode.LinePosition <= nodeEnd.LinePosition)) Then
                        nodesDeleteStart.Add(node)
                    End If
                Next

                ' Records this pair's nodes so the check above skips them in later pairs.
                foundParents.Add(nodeStart)
                foundParents.Add(nodeEnd)

            Next
        Next

        If nodesDeleteStart.Count > 0 Then
            For Each nodeRemove In nodesDeleteStart.Distinct()
                Try
                    ' An exception while removing one node is ignored so the remaining removals
                    ' still run.
                    nodeRemove.ParentNode.RemoveChild(nodeRemove)
                Catch ex As Exception

                End Try
            Next

            ' The marker element is removed before saving so it does not end up in the message.
            nodeFwdLineStart.ParentNode.RemoveChild(nodeFwdLineStart)


            Using s As New StringWriter()
                complexHtml.Save(s)
                context.Message.HtmlBody = s.GetStringBuilder().ToString()
            End Using

            context.MessageReport.Info("Range by html tag found and deleted")
            Return True
        Else
            ' Start is taken for each pair whose nodes differ, and is measured in beforeFwd.
            ' A start node not found in beforeFwd is skipped.
            Dim start As Integer = -2

            ' Fallback string cut: for each distinct pair, the start element's OuterHtml is
            ' located in beforeFwd. The text after it is cut up to the next occurrence of the end
            ' element's OuterHtml, leaving both elements in place.
            For ie1 As Integer = 0 To nodesStart.Count - 1
                For ie2 As Integer = 0 To nodesEnd.Count - 1

                    Dim n1 = nodesStart(ie1)
                    Dim n2 = nodesEnd(ie2)

                    If n1 Is n2 Then Continue For
                    Dim startIndex As Integer = beforeFwd.IndexOf(n1.OuterHtml)
                    If startIndex < 0 Then Continue For
                    ' start is just past the start element's trimmed OuterHtml, so the start
                    ' element itself is kept.
                    start = startIndex + n1.OuterHtml.Trim().Length

                    Dim [end] As Integer = beforeFwd.IndexOf(n2.OuterHtml, start)

                    ' IndexOf returns -1 when the end element is not found after start, which
                    ' fails this test and moves on to the next pair.
                    If start <= [end] Then
                        context.Message.HtmlBody = beforeFwd.Substring(0, start) & beforeFwd.Substring([end]) & fromFwd
                        context.MessageReport.Info("Range by html tag found and deleted. Simple cut")
                        Return True
                    End If

                Next
            Next

            context.MessageReport.Info("Range by html tag not found")

        End If

        Return False
    End Function

    ''' <summary>
    ''' Tree-based deletion over the whole HTML body, using the same matching, pair selection and
    ''' node collection as the forward-line version, without the forward-line limit. It returns
    ''' False without changes when a pattern is not a single text-only element or no matching nodes
    ''' exist.
    ''' </summary>
    Public Function DeleteHtmlTagRange(context As IRuleContext) As Boolean
        Dim startDoc As New HtmlDocument
        startDoc.LoadHtml(HtmlRange.Start)

        Dim endDoc As New HtmlDocument
        endDoc.LoadHtml(HtmlRange.End)

        If Not IsValidHtml(startDoc) OrElse Not IsValidHtml(endDoc) Then
            Return False
        End If

        context.MessageReport.Info("Trying find range by tags in html structure")

        ' The body is parsed into its own document, and the body is replaced only when nodes are
        ' actually removed.
        Dim bufDoc As New HtmlDocument
        bufDoc.LoadHtml(context.Message.HtmlBody)

        Dim nodesStart As List(Of HtmlNode) = SafeNodeCollection(bufDoc.DocumentNode.SelectNodes($".//{DocTag(startDoc)}")).Where(Function(f) String.Compare(NodeContent(f), DocContent(startDoc).Trim(), True) = 0).ToList()
        Dim nodesEnd As List(Of HtmlNode) = SafeNodeCollection(bufDoc.DocumentNode.SelectNodes($".//{DocTag(endDoc)}")).Where(Function(f) String.Compare(NodeContent(f), DocContent(endDoc).Trim(), True) = 0).ToList()

        If nodesStart.Count = 0 Then
            context.MessageReport.Info("Start tag <{0}> with content ""{1}"" not found", DocTag(startDoc), DocContent(startDoc))
            Return False
        End If

        If nodesEnd.Count = 0 Then
            context.MessageReport.Info("End tag <{0}> with content ""{1}"" not found", DocTag(endDoc), DocContent(endDoc))
            Return False
        End If

        Dim nodesDelete As New List(Of HtmlNode)
        Dim foundParents As New List(Of HtmlNode)
        Dim allNodes As New List(Of HtmlNode)
        GetAllNodes(bufDoc.DocumentNode, allNodes)

        For indexStart As Integer = 0 To nodesStart.Count - 1
            If nodesDelete.Count > 0 Then
                Exit For
            End If

            For indexEnd As Integer = 0 To nodesEnd.Count - 1
                If nodesDelete.Count > 0 Then
                    Exit For
                End If

                Dim nodeStart As HtmlNode = nodesStart(indexStart)
                Dim nodeEnd As HtmlNode = nodesEnd(indexEnd)
                ' Same filters as the forward-line version: distinct nodes, start not after end,
                ' and nodes not used before.
                If nodeStart Is nodeEnd Then Continue For

                If nodeStart.Line > nodeEnd.Line Then Continue For
                If nodeStart.Line = nodeEnd.Line AndAlso nodeStart.LinePosition > nodeEnd.LinePosition Then Continue For
                If foundParents.Contains(nodeStart) OrElse foundParents.Contains(nodeEnd) Then Continue For

                For Each node As HtmlNode In allNodes
                    If node Is nodeStart OrElse node Is nodeEnd Then Continue For

                    If node.Line < nodeStart.Line Then Continue For
                    If node.Line = nodeStart.Line AndAlso node.LinePosition < nodeStart.LinePosition Then Continue For

                    If node.Line > nodeEnd.Line Then Continue For
                    If node.Line = nodeEnd.Line AndAlso node.LinePosition > nodeEnd.LinePosition Then Continue For

                    ' A node is collected only when its next sibling, if any, does not begin after
                    ' nodeEnd, so elements that enclose the end node survive.
                    Dim nextNode = node.ParentNode.ChildNodes.Cast(Of HtmlNode).SkipWhile(Function(f) Not f Is node).Skip(1).FirstOrDefault()
                    If nextNode Is Nothing OrElse (nextNode.Line <= nodeEnd.Line AndAlso (nextNode.Line <> nodeEnd.Line OrElse nextNode.LinePosition <= nodeEnd.LinePosition)) Then
                        nodesDelete.Add(node)
                    End If
                Next

                foundParents.Add(nodeStart)
                foundParents.Add(nodeEnd)

            Next
        Next

        ' Duplicates are removed with Distinct before removal, and per-node removal errors are
        ' ignored.
        If nodesDelete.Count > 0 Then
            For Each nodeRemove In nodesDelete.Distinct()
                Try
                    nodeRemove.ParentNode.RemoveChild(nodeRemove)
                Catch ex As Exception

                End Try
            Next


            Using s As New StringWriter()
                bufDoc.Save(s)
                context.Message.HtmlBody = s.GetStringBuilder().ToString()
            End Using

            context.MessageReport.Info("Range by html tag found and deleted")
            Return True
        Else
            ' String-cut fallback on the current HtmlBody: the text between the start element's
            ' OuterHtml and the next occurrence of the end element's OuterHtml is removed, and the
            ' first pair that fits wins.
            For indexStart As Integer = 0 To nodesStart.Count - 1
                For indexEnd As Integer = 0 To nodesEnd.Count - 1

                    Dim nodeStart As HtmlNode = nodesStart(indexStart)
                    Dim nodeEnd As HtmlNode = nodesEnd(indexEnd)

                    If nodeStart Is nodeEnd Then Continue For

                    ' The start element's OuterHtml is searched from the beginning of the body, so
                    ' its first textual occurrence is used.
                    Dim start As Integer = context.Message.HtmlBody.IndexOf(nodeStart.OuterHtml) + nodeStart.OuterHtml.Trim().Length
                    Dim [end] As Integer = context.Message.HtmlBody.IndexOf(nodeEnd.OuterHtml, start)

                    If start <= [end] Then
                        context.Message.HtmlBody = context.Message.HtmlBody.Substring(0, start) & context.Message.HtmlBody.Substring([end])
                        context.MessageReport.Info("Range by html tag found and deleted. Simple cut")
                        Return True
                    End If
                Next
            Next

            context.MessageReport.Info("Range by html tag not found")
        End If

        Return False
    End Function

    ''' <summary>
    ''' Only considers start and end nodes that share a parent, and deletes the siblings strictly
    ''' between them. At least one sibling must lie between the two nodes.
    ''' </summary>
    Public Function DeleteHtmlTagRangeOld(context As IRuleContext) As Boolean
        Dim startDoc As New HtmlDocument
        startDoc.LoadHtml(HtmlRange.Start)

        Dim endDoc As New HtmlDocument
        endDoc.LoadHtml(HtmlRange.End)

        If Not IsValidHtml(startDoc) OrElse Not IsValidHtml(endDoc) Then
            Return False
        End If

        context.MessageReport.Info("Trying find range by tags in html structure")

        Dim bufDoc As New HtmlDocument
        bufDoc.LoadHtml(context.Message.HtmlBody)

        ' The XPath "//" here searches the whole document, and ".//" from the root node finds the
        ' same elements.
        Dim nodesStart As List(Of HtmlNode) = SafeNodeCollection(bufDoc.DocumentNode.SelectNodes($"//{DocTag(startDoc)}")).Where(Function(f) String.Compare(NodeContent(f), DocContent(startDoc).Trim(), True) = 0).ToList()
        Dim nodesEnd As List(Of HtmlNode) = SafeNodeCollection(bufDoc.DocumentNode.SelectNodes($"//{DocTag(endDoc)}")).Where(Function(f) String.Compare(NodeContent(f), DocContent(endDoc).Trim(), True) = 0).ToList()

        If nodesStart.Count = 0 Then
            context.MessageReport.Info("Start tag <{0}> with content ""{1}"" not found", DocTag(startDoc), DocContent(startDoc))
            Return False
        End If

        If nodesEnd.Count = 0 Then
            context.MessageReport.Info("End tag <{0}> with content ""{1}"" not found", DocTag(endDoc), DocContent(endDoc))
            Return False
        End If

        Dim nodesDelete As New List(Of HtmlNode)

        Dim shouldTryToo As Boolean = False
        ' shouldTryToo exits both loops after the first same-parent pair with siblings between.
        For indexStart As Integer = 0 To nodesStart.Count - 1
            For indexEnd As Integer = 0 To nodesEnd.Count - 1

                Dim nodeStart As HtmlNode = nodesStart(indexStart)
                Dim nodeEnd As HtmlNode = nodesEnd(indexEnd)

                If nodeStart Is nodeEnd Then Continue For

                If nodeStart.ParentNode Is nodeEnd.ParentNode Then

                    Dim listChild As List(Of HtmlNode) = nodeStart.ParentNode.ChildNodes.Cast(Of HtmlNode).ToList()
                    Dim indexNodeStart As Integer = listChild.IndexOf(nodeStart)
                    Dim indexNodeEnd As Integer = listChild.IndexOf(nodeEnd)
                    ' Example: if the children are [start, a, b, end] at indexes 0..3, then
                    ' Skip(1).Take(2) selects a and b.
                    If indexNodeStart <= indexNodeEnd AndAlso indexNodeStart + 1 <> indexNodeEnd Then
                        nodesDelete.AddRange(listChild.Skip(indexNodeStart + 1).Take(indexNodeEnd - indexNodeStart - 1))
                        shouldTryToo = True
                        Exit For
                    End If
                End If
            Next

            If shouldTryToo Then
                Exit For
            End If
        Next

        ' The same string-cut fallback as DeleteHtmlTagRange runs when no sibling range was found.
        If nodesDelete.Count > 0 Then
            For Each nodeRemove In nodesDelete
                Try
                    nodeRemove.ParentNode.RemoveChild(nodeRemove)
                Catch ex As Exception

                End Try
            Next
            Using s As New StringWriter()
                bufDoc.Save(s)
                context.Message.HtmlBody = s.GetStringBuilder().ToString()
            End Using

            context.MessageReport.Info("Range by html tag found and deleted")
            Return True
        Else
            For indexStart As Integer = 0 To nodesStart.Count - 1
                For indexEnd As Integer = 0 To nodesEnd.Count - 1

                    Dim nodeStart As HtmlNode = nodesStart(indexStart)
                    Dim nodeEnd As HtmlNode = nodesEnd(indexEnd)


                    If nodeStart Is nodeEnd Then Continue For

                    Dim start As Integer = context.Message.HtmlBody.IndexOf(nodeStart.OuterHtml) + nodeStart.OuterHtml.Trim().Length
                    Dim [end] As Integer = context.Message.HtmlBody.IndexOf(nodeEnd.OuterHtml, start)

                    If start <= [end] Then
                        context.Message.HtmlBody = context.Message.HtmlBody.Substring(0, start) & context.Message.HtmlBody.Substring([end])
                        context.MessageReport.Info("Range by html tag found and deleted. Simple cut")
                        Return True
                    End If
                Next
            Next

            context.MessageReport.Info("Range by html tag not found")
        End If

        Return False
    End Function

    ''' <summary>
    ''' HTML deletion: the tree-based methods are tried first, and if they fail, control jumps to a
    ''' string search. In that search, a marker made of one opening and one closing tag is matched
    ''' after tags and whitespace are normalised. The Finally block removes inline images whose
    ''' content id no longer appears in the body, whichever path returned.
    ''' </summary>
    Public Function DeleteHtmlRange(context As IRuleContext) As Boolean
        Dim s As String = context.Message.HtmlBody

        If String.IsNullOrEmpty(s) Then
            Return False
        Else
            context.MessageReport.Info(My.Resources.MessageHasHtmlBody)
            context.MessageReport.Info("Searching html body for specified range. Start: ""{0}"". End: ""{1}""", HtmlRange.Start, HtmlRange.End)

            '' Holds embedded images that are referenced by their content id in the html body.
            Dim embeddedImages As New Dictionary(Of String, IAttachment)
            ' Records, once per content id, each attachment whose content id appears in the
            ' original body, so the Finally block can detect images the deletion removed.
            For Each attachment As IAttachment In context.Message.Attachments.Where(Function(a) Not String.IsNullOrEmpty(a.ContentId))
                If context.Message.HtmlBody.Contains(attachment.ContentId) AndAlso Not embeddedImages.ContainsKey(attachment.ContentId) Then
                    embeddedImages.Add(attachment.ContentId, attachment)
                End If
            Next

            Try
                Dim bufFwdLine As String = Nothing
                ' s and bufFwdLine take the upper and forwarded parts from the split. When the
                ' split fails, the tree search runs on the whole body and the string search still
                ' uses s.
                If AboveForwardLine Then
                    Log.Debug("Searching above forward line only for delete range")

                    ' A failed tree search on the upper part jumps to the string search, which
                    ' later appends bufFwdLine back.
                    If MessageHelper.SplitHtmlMessageByForwardLine(s, s, bufFwdLine, DisclaimerHelper.GetForwardLineSettings(context), DisclaimerHelper.GetTxtForwardLines(context), context.MessageReport) Then
                        If Not DeleteHtmlTagRangeAboveForwardLine(s, bufFwdLine, context) Then
                            GoTo RangeError
                        End If
                        Return True
                    Else
                        If Not DeleteHtmlTagRange(context) Then
                            GoTo RangeError
                        End If
                        Return True
                    End If
                Else
                    ' Without the forward-line option, tree-based deletion is tried first, and on
                    ' failure control drops through to the string search below.
                    If DeleteHtmlTagRange(context) Then
                        Return True
                    End If
                End If
RangeError:

                ' start is an Object holding an Integer, so the later comparisons with it are
                ' late-bound.
                Dim start As Object = -1
                Dim startValue As String = HtmlRange.Start
                Dim [end] As String = HtmlRange.End


                ' Support for html tags
                If HtmlRange.Start.StartsWith("<") AndAlso HtmlRange.Start.EndsWith(">") AndAlso GetTags(HtmlRange.Start).Count = 2 Then
                    ' This branch runs only when the start marker begins with "<", ends with ">"
                    ' and contains exactly two tags.
                    Dim listTags As List(Of String) = GetTags(HtmlRange.Start)
                    Dim delTags() As String = {listTags(0), listTags(1), " ", vbTab, vbCrLf, vbCr}
                    ' The expected content is the lowercased marker with both tags and all spaces,
                    ' tabs, CR and CRLF removed.
                    Dim normalizeStartValue = Replace(HtmlRange.Start, delTags, "")
                    Dim position As Integer = 0
                    context.MessageReport.Info("Tags detected in html start. Searching a tag sequence {0}{1} with '{2}' inside", listTags(0), listTags(1), normalizeStartValue)
                    ' Each loop finds an opening tag, then the nearest closing tag after it. The
                    ' substring between them is normalised and compared. Example: the marker
                    ' "<b>Confidential Notice</b>" matches "<b>Confidential <i>Notice</i></b>",
                    ' because both normalise to "confidentialnotice".
                    While True
                        Dim posStart As Integer = s.IndexOf(listTags(0), position, StringComparison.OrdinalIgnoreCase)
                        If posStart < 0 Then
                            Exit While
                        End If
                        ' Advancing position to posStart + 1 makes the next loop look for a later
                        ' opening tag after a mismatch.
                        position = posStart + 1
                        Dim posEnd As Integer = s.IndexOf(listTags(1), position, StringComparison.OrdinalIgnoreCase)
                        If posEnd < 0 Then
                            Exit While
                        End If
                        Dim foundValue = s.Substring(posStart, posEnd - posStart + listTags(1).Length)
                        context.MessageReport.Info("Found sequence '{0}'.", foundValue)

                        ' ReplaceTags also removes any nested tags left inside the found sequence,
                        ' so only its text is compared.
                        Dim normalizeCheckValue = ReplaceTags(Replace(foundValue, delTags, ""))
                        If String.Compare(normalizeStartValue, normalizeCheckValue, True) = 0 Then
                            start = posStart
                            context.MessageReport.Info("Sequence match.")
                            Exit While
                        Else
                            context.MessageReport.Info("Sequence not match. ('{0}'<>'{1}')", normalizeStartValue, normalizeCheckValue)
                        End If
                    End While
                Else
                    ' When the marker is not a two-tag sequence, it is matched literally, ignoring
                    ' case.
                    start = s.IndexOf(HtmlRange.Start, StringComparison.OrdinalIgnoreCase)
                End If

                ' A missing start marker ends the string search without changes.
                If start < 0 Then
                    context.MessageReport.Info(My.Resources.RangeNotFoundHtmlBody, HtmlRange.Start, HtmlRange.End)
                    Return False
                End If

                Dim startFrom As Integer = -1

                ' Support for html tags
                If HtmlRange.End.StartsWith("<") AndAlso HtmlRange.End.EndsWith(">") AndAlso GetTags(HtmlRange.End).Count = 2 Then
                    ' The end marker gets the same two-tag matching as the start, beginning after
                    ' the start position plus the configured start marker's length.
                    Dim listTags As List(Of String) = GetTags(HtmlRange.End)
                    Dim delTags() As String = {listTags(0), listTags(1), " ", vbTab, vbCrLf, vbCr}
                    Dim normalizeEndValue = Replace(HtmlRange.End, delTags, "")

                    Dim position As Integer = start + HtmlRange.Start.Length
                    context.MessageReport.Info("Tags detected in html end. Searching a tag sequence {0}{1} with '{2}' inside", listTags(0), listTags(1), normalizeEndValue)
                    While True
                        Dim posStart As Integer = s.IndexOf(listTags(0), position, StringComparison.OrdinalIgnoreCase)
                        If posStart < 0 Then
                            Exit While
                        End If
                        position = posStart + 1
                        Dim posEnd As Integer = s.IndexOf(listTags(1), position, StringComparison.OrdinalIgnoreCase)
                        If posEnd < 0 Then
                            Exit While
                        End If
                        Dim foundValue = s.Substring(posStart, posEnd - posStart + listTags(1).Length)
                        ' [end] holds the most recently found sequence, so its length, not the
                        ' configured marker's, marks where the range stops.
                        [end] = foundValue

                        context.MessageReport.Info("Found sequence '{0}'.", foundValue)
                        Dim normalizeCheckValue = ReplaceTags(Replace(foundValue, delTags, ""))
                        If String.Compare(normalizeEndValue, normalizeCheckValue, True) = 0 Then
                            startFrom = posStart
                            context.MessageReport.Info("Sequence match.")
                            Exit While
                        Else
                            context.MessageReport.Info("Sequence not match. ('{0}'<>'{1}')", normalizeEndValue, normalizeCheckValue)
                        End If
                    End While
                Else
                    ' For a literal end marker, [end] keeps HtmlRange.End, and its length is added
                    ' below.
                    startFrom = s.IndexOf(HtmlRange.End, start + HtmlRange.Start.Length, StringComparison.OrdinalIgnoreCase)
                End If

                ' The range is valid only when both positions were found and the start does not
                ' come after the end.
                If start < 0 OrElse startFrom < 0 OrElse start > startFrom Then
                    context.MessageReport.Info(My.Resources.RangeNotFoundHtmlBody, HtmlRange.Start, HtmlRange.End)
                    Return False
                End If

                ' startFrom now points just past the end marker, so buf2 covers both markers and
                ' everything between them.
                startFrom = startFrom + [end].Length
                context.MessageReport.Info($"Range found. Start index: {start}. End index: {startFrom}")
                Dim buf1 As String = s.Substring(0, start)
                Dim buf2 As String = s.Substring(start, startFrom - start)
                Dim buf3 As String = s.Substring(startFrom)

                ' buf1, buf2 and buf3 are the text before, inside and after the range. The images
                ' they reference are resolved to attachments.
                Dim buf1_attach As List(Of IAttachment) = GetHtmlPartAttachments(buf1, context.Message.Attachments)
                Dim buf2_attach As List(Of IAttachment) = GetHtmlPartAttachments(buf2, context.Message.Attachments)
                Dim buf3_attach As List(Of IAttachment) = GetHtmlPartAttachments(buf3, context.Message.Attachments)

                ' An attachment is removed only when it is referenced inside the range and nowhere
                ' before or after it.
                For Each a As IAttachment In buf2_attach
                    If Not buf1_attach.Contains(a) AndAlso Not buf3_attach.Contains(a) Then
                        Log.Debug(String.Format("Removing attachment. ContentID:{0}. Filename:{1}", a.ContentId, a.LongFilename))
                        context.Message.Attachments.Remove(a)
                        context.MessageReport.Info(My.Resources.DeleteAttachmentFromHtmlDeleteRange, a.LongFilename, a.ContentId)

                    End If
                Next

                context.MessageReport.Info(String.Format("Deleting html range from position {0} to {1}", start, startFrom))

                ' One CRLF right after the deleted range is dropped. bufFwdLine is Nothing when no
                ' split happened, and it then interpolates as an empty string.
                If Not buf3.StartsWith(vbCrLf) Then
                    context.Message.HtmlBody = buf1 & buf3 & $"{bufFwdLine}"
                Else
                    context.Message.HtmlBody = buf1 & buf3.Substring(vbCrLf.Length) & $"{bufFwdLine}"
                End If

                context.MessageReport.Info(My.Resources.RangeDeletedHtmlBody, start, startFrom)
                Return True
            Finally
                ' Ensure if range removes all (or part of) any embedded inline image
                ' then these attachments, which are likely used nowhere else in the message, should also be removed.
                ' Otherwise the image bytes will linger and may cause a rejection by the policies size check if
                ' they form a large number of bytes.

                For Each embeddedImage As KeyValuePair(Of String, IAttachment) In embeddedImages
                    ' An image counts as removed when its content id no longer appears anywhere in
                    ' the final body. This check also runs after early returns, but it only finds
                    ' such images when the body changed.
                    If Not context.Message.HtmlBody.Contains(embeddedImage.Key) Then
                        ' Deletion of html has removed the image.
                        ' Use query and ToList() to obtain a COPY of the attachments to be removed as fix for bug 323.
                        Dim imageId As String = embeddedImage.Key '' Note: DO NOT USE embeddedImage.Value.ContentID instead. See BUG 323.
                        ' Every attachment with this content id is removed, not only the one
                        ' recorded in the dictionary.
                        For Each attachment As IAttachment In (From a As IAttachment In context.Message.Attachments
                                                       Where a.ContentId = imageId).ToList()
                            Log.Debug(String.Format("Removing attachment. ContentID:{0}. Filename:{1}", attachment.ContentId, attachment.LongFilename))
                            context.MessageReport.Info(My.Resources.DeleteAttachmentFromHtmlDeleteRange, attachment.LongFilename, attachment.ContentId)
                            context.Message.Attachments.Remove(attachment)
                        Next
                    End If
                Next
            End Try
        End If
    End Function

    ''' <summary>
    ''' Resolves each image source found in the HTML fragment to attachments: "cid:" sources match
    ''' by ContentId, and other sources match by LongFilename or Filename, all ignoring case. A
    ''' source referenced twice adds its attachment twice.
    ''' </summary>
    Public Function GetHtmlPartAttachments(html As String, attachments As IEnumerable(Of IAttachment)) As List(Of IAttachment)
        Dim result As New List(Of IAttachment)
        For Each match As Match In HtmlHelper.GetImageSourceMatches(html)
            Dim src As String = match.Value
            ' Substring(4) drops the "cid:" prefix, leaving the content id compared below.
            If src.StartsWith("cid:", StringComparison.InvariantCultureIgnoreCase) Then
                Dim cid As String = src.Substring(4)
                ' Use the attachment's ContentId when refering to this attachment.
                For Each attachment As IAttachment In attachments
                    If String.Compare(attachment.ContentId, cid, True) = 0 Then
                        result.Add(attachment)
                    End If
                Next
            Else
                ' Use the attachment's LongFilename when refering to this attachment.
                For Each attachment As IAttachment In attachments
                    If String.Compare(attachment.LongFilename, src, True) = 0 OrElse _
                        String.Compare(attachment.Filename, src, True) = 0 Then
                        result.Add(attachment)
                    End If
                Next
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Fills the resource format with the six markers in the order text, HTML, RTF, start before
    ''' end.
    ''' </summary>
    Protected Overrides Function GetDescription() As System.String
        Return String.Format(My.Resources.Action_DeleteRange_Description, TextRange.Start, TextRange.End, HtmlRange.Start, HtmlRange.End, RtfRange.Start, RtfRange.End)
    End Function

    ''' <summary>
    ''' Accepts a pattern that parsed without errors into exactly one top-level element whose only
    ''' child is text. Example: "&lt;p&gt;Hello&lt;/p&gt;" passes, while "Hello" and
    ''' "&lt;p&gt;&lt;b&gt;Hi&lt;/b&gt;&lt;/p&gt;" fail. The Boolean result is returned boxed as
    ''' Object.
    ''' </summary>
    Public Shared Function IsValidHtml(doc As HtmlDocument) As Object
        If doc.ParseErrors.Count > 0 Then Return False
        If doc.DocumentNode.ChildNodes.Count <> 1 Then Return False
        If TypeOf doc.DocumentNode.ChildNodes(0) Is HtmlTextNode Then Return False
        If doc.DocumentNode.ChildNodes(0).ChildNodes.Count <> 1 Then Return False
        If Not TypeOf doc.DocumentNode.ChildNodes(0).ChildNodes(0) Is HtmlTextNode Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Reads the tag name of the single top-level element, so it relies on IsValidHtml having
    ''' passed.
    ''' </summary>
    Public Shared Function DocTag(doc As HtmlDocument) As String
        Return doc.DocumentNode.FirstChild.Name
    End Function

    ''' <summary>
    ''' Returns the text of the single top-level element, which the node filters compare after
    ''' trimming.
    ''' </summary>
    Public Shared Function DocContent(doc As HtmlDocument) As String
        Return doc.DocumentNode.FirstChild.InnerText
    End Function

    ''' <summary>
    ''' Removes the platform newline and trims, so markup that wraps a marker's text across lines
    ''' still matches the pattern text.
    ''' </summary>
    Public Shared Function NodeContent(node As HtmlNode) As String
        Return node.InnerText.Replace(Environment.NewLine, String.Empty).Trim()
    End Function

End Class
