' Appends a configured disclaimer to the plain text, RTF and HTML bodies of a message under rule
' processing. Before appending, it fills placeholders from the sender's directory entry, from
' header-derived macros and from optional variable files. PerformAction handles each body format
' in its own Try block, so a failure in one format is reported and logged without stopping the
' others. A "DisclaimerAlreadyAdded" process property keeps sent-items body entries from being
' written by a later run. Placeholder filling runs in two stages around macro expansion:
' MakeReplacementsBevoreConvert first, then MakeReplacementsAfterConvert. In the HTML stage,
' ImgSourceEvaluatorProc turns local image sources into cid: attachments, using three instance
' fields that are set just before that stage and cleared in its Finally block.
Imports System.Runtime.Serialization
Imports System.ComponentModel
Imports GALVENO.MailPolicy.Core.Logging
Imports GALVENO.MailPolicy.Core.ActiveDirectory
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Text
Imports GALVENO.MailPolicy.Core.SpecialVariablesBuilder

''' <summary>
''' Only Disclaimer and ForceSetEncoding are data members; the NonSerialized fields hold state for a
''' single PerformAction call.
''' </summary>
<Serializable()> _
<DataContract()> _
Public Class AddDisclaimerAction
    Inherits Action

    ''' <summary>
    ''' Shared logger, also used for the debug output of the placeholder replacement methods below.
    ''' </summary>
    Public Shared Log As ILogger = LogManager.GetLogger("AddDisclaimerAction")

    Private Shared _variablesCache As New VariablesCache

    ''' <summary>
    ''' Set only during the HTML stage, so the image callback can reach the message, its attachments
    ''' and the update container; reset to Nothing in that stage's Finally block.
    ''' </summary>
    <NonSerialized()> Dim _currentContext As IRuleContext
    ''' <summary>
    ''' Maps an image's full file path to the content ID it was given, so an image referenced
    ''' several times in one disclaimer is attached once.
    ''' </summary>
    <NonSerialized()> Dim _attachDict As Dictionary(Of String, String)
    ''' <summary>
    ''' Folder of the HTML disclaimer file; relative image sources are resolved against it.
    ''' </summary>
    <NonSerialized()> Dim _imagePath As String
    ''' <summary>
    ''' Holds the disclaimer file paths (optionally "path|name"), variable file paths, header name
    ''' and position; IsEmpty is True while this is Nothing.
    ''' </summary>
    <DataMember()> _
    Public Property Disclaimer() As Disclaimer = Nothing

    ''' <summary>
    ''' When non-empty, it is written to the message property "ForceEncoding" before any body is
    ''' changed.
    ''' </summary>
    <DataMember()> _
    Public Property ForceSetEncoding As String = String.Empty


    Public Const ForwardLineFile As String = "fwdline.txt"
    Public Const ForwardLineSettingsFile As String = "fwdline.xml"

    ''' <summary>
    ''' Copied from the context at the start of PerformAction. The replacement methods read the
    ''' separator settings from this field, while passing their mySettings parameter on to
    ''' clsReplacements; callers pass this same object as mySettings.
    ''' </summary>
    <NonSerialized()> Dim CISignSettings As clsCISignSettings

    ''' <summary>
    ''' True because the action rewrites message bodies.
    ''' </summary>
    Public Overrides ReadOnly Property IsContentRelated As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property IsRecipientRelated As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Runs the text, RTF and HTML stages in that order, and each stage runs only when the message
    ''' has that body kind. Returns MessageChanged if at least one stage appended its disclaimer. A
    ''' failing stage reports its error but does not abort the others.
    ''' </summary>
    Public Overrides Function PerformAction(ByVal context As IRuleContext) As ActionResult
        ' One builder serves the variable-file processing of all three formats.
        Dim svb = New SpecialVariablesBuilder(context.MessageReport)

        Me.CISignSettings = context.CISignSettings
        ' A read-only context returns before the message, its properties or the macro prefix are
        ' touched.
        If context.ReadOnly Then Return ActionResult.Nothing

        ' Force the Encoding 
        Dim mimeEncoding = System.Text.Encoding.UTF8

        Dim appendedDisclaimer = False

        If Not String.IsNullOrEmpty(Me.ForceSetEncoding) Then context.Message.Properties.SetStringProperty("ForceEncoding", Me.ForceSetEncoding)

        ' Read once, before any stage runs. Setting the property inside this call therefore does
        ' not stop the RTF and HTML stages from also writing their sent-items entries; only a
        ' later run in the same process sees True.
        Dim DisclaimerAlreadyAdded = context.ProcessProperties.ContainsProperty("DisclaimerAlreadyAdded", False)

        ' Saved so the Finally block can restore it, keeping a "Delegate_" or "Header_" prefix
        ' from leaking into later actions that share this macro builder.
        Dim currentPrefix = context.MacroStringBuilder.MacroPrefix
        Try
            If Me.Disclaimer.UseDelegateSender AndAlso context.DelegateSender IsNot Nothing Then
                context.MacroStringBuilder.MacroPrefix = "Delegate_"
            End If
            ' A successful header lookup switches the prefix to "Header_", which overrides the
            ' delegate prefix set just above. A failure is only logged, and the prefix stays as it
            ' was.
            If Not String.IsNullOrEmpty(Me.Disclaimer.HeaderName) Then
                Dim headerValue = context.Message.GetHeaderValue(Me.Disclaimer.HeaderName)
                Log.Debug("Trying add macros for header {0}:{1}", Me.Disclaimer.HeaderName, headerValue)
                If Not String.IsNullOrEmpty(headerValue) Then
                    Try
                        If DirectCast(context.GetService(GetType(IMacroStringBuilderProvider)), IMacroStringBuilderProvider).AppendMacros(context.MacroStringBuilder, headerValue, "Header_") Then
                            context.MacroStringBuilder.MacroPrefix = "Header_"
                        End If
                    Catch ex As Exception
                        Log.Warn(ex, "Failed to append macros for header {0}:{1}", Me.Disclaimer.HeaderName, headerValue)
                    End Try
                Else
                    Log.Debug("Header {0} is empty", Me.Disclaimer.HeaderName)
                End If
            End If


            Dim cUser As CIUser = Nothing
            ' Only an AD user yields a cUser. With any other sender object, or none, every
            ' MakeReplacements call below is skipped, but macro expansion still runs.
            If context.SenderAdObject IsNot Nothing AndAlso TypeOf context.SenderAdObject Is ActiveDirectory.ADUser Then

                cUser = DirectCast(context.SenderAdObject, ActiveDirectory.ADUser).ToCIUser(CISignSettings)

                ' Groups added at runtime come first, then in-variable replacements, and only then
                ' are the sender macros appended, with an empty prefix.
                cUser = clsReplacements.AutoAddGroupAtRuntime(cUser, CISignSettings)
                cUser = clsReplacements.ReplaceInVariable(cUser, CISignSettings)

                MacroHelper.AppendSenderMacros(context.MacroStringBuilder, cUser, "")


            End If

            ' Plain text section
            If context.Message.ContainsTxtBody OrElse (Not context.Message.ContainsTxtBody AndAlso Not context.Message.ContainsHtmlBody AndAlso Not context.Message.ContainsRtfBody) Then

                Try
                    context.MessageReport.Info(My.Resources.MessageHasPlainTextBody)

                    Dim originalTxtDisclaimer As String = String.Empty
                    Dim preparedTxtDisclaimer As String = String.Empty
                    Dim txtDisclaimerPath As String = Me.Disclaimer.TextDisclaimer
                    ' "path|name": the part after the last "|" is the name used for file-name
                    ' placeholders, and the path part is read, while the property keeps both. For
                    ' example, "C:\d\a.txt|Sales_AB" gives the name "Sales_AB.txt" and the
                    ' path "C:\d\a.txt".
                    If txtDisclaimerPath.Contains("|") Then
                        originalTxtDisclaimer = txtDisclaimerPath.Substring(txtDisclaimerPath.LastIndexOf("|") + 1)

                        ' The extension is added because the replacement methods cut the name at
                        ' its last "."; without it, "Sales_AB" would lose part of its name.
                        If Not originalTxtDisclaimer.ToLower.EndsWith(".txt") Then originalTxtDisclaimer += ".txt"
                        txtDisclaimerPath = txtDisclaimerPath.Substring(0, txtDisclaimerPath.LastIndexOf("|"))
                        context.MessageReport.Debug("Rename TXT Disclaimer to: " & originalTxtDisclaimer)
                    End If

                    ' Read through the file cache with no explicit encoding, unlike the RTF file.
                    preparedTxtDisclaimer = cifilecache.ReadAllTextFromCache(txtDisclaimerPath, False, Nothing).ContentString

                    ' Keeps the raw disclaimer as a report file, keyed by the path part's file
                    ' name rather than the renamed name; GetOrAdd leaves an existing entry with
                    ' the same key in place.
                    context.Message.ReportFiles.GetOrAdd(String.Format("disclaimer_{0}.txt", Path.GetFileNameWithoutExtension(txtDisclaimerPath)), Encoding.UTF7.GetBytes(preparedTxtDisclaimer))

                    If cUser IsNot Nothing Then
                        Dim filename As String = txtDisclaimerPath
                        If Not String.IsNullOrEmpty(originalTxtDisclaimer) Then
                            filename = originalTxtDisclaimer
                        End If

                        ' File-name placeholders use the renamed name when one was given,
                        ' otherwise the path part.
                        preparedTxtDisclaimer = MakeReplacementsBevoreConvert(myFormat.txt, filename, preparedTxtDisclaimer, cUser, CISignSettings)

                    End If

                    ' With a variables file, macros are expanded first, and then the variable
                    ' content is applied through the special variables builder.
                    If Not String.IsNullOrEmpty(Disclaimer.TextVariables) Then
                        context.MacroStringBuilder.BuildTextString(preparedTxtDisclaimer, preparedTxtDisclaimer)
                        Dim variablesContent = cifilecache.ReadAllTextFromCache(Disclaimer.TextVariables, False, Nothing).ContentString
                        preparedTxtDisclaimer = svb.ProcessTxt(preparedTxtDisclaimer, variablesContent)
                    End If


                    ' variables aus dem Disclaimer ersetzen
                    context.MacroStringBuilder.BuildTextString(preparedTxtDisclaimer, preparedTxtDisclaimer)

                    If cUser IsNot Nothing Then
                        Dim filename As String = txtDisclaimerPath
                        If Not String.IsNullOrEmpty(originalTxtDisclaimer) Then
                            filename = originalTxtDisclaimer
                        End If
                        preparedTxtDisclaimer = MakeReplacementsAfterConvert(myFormat.txt, filename, preparedTxtDisclaimer, cUser, CISignSettings)
                    End If

                    ' Report copy of the disclaimer after all replacements, alongside the raw copy
                    ' written earlier.
                    context.Message.ReportFiles.GetOrAdd(String.Format("disclaimer_{0}_prepared.txt", Path.GetFileNameWithoutExtension(txtDisclaimerPath)), Encoding.UTF7.GetBytes(preparedTxtDisclaimer))

                    ' Where the text goes relative to the existing body is decided by the helper
                    ' from the Disclaimer settings.
                    context.Message.TxtBody = DisclaimerHelper.AppendTextDisclaimer(context.Message.TxtBody, preparedTxtDisclaimer, Me.Disclaimer, context)

                    ' update sent items if required
                    If Me.UpdateSentItems AndAlso Not DisclaimerAlreadyAdded Then
                        ' The whole new text body is stored, UTF-8 encoded, as "body.txt" for the
                        ' sent-items update.
                        context.UpdateContainer.AddEntry(String.Empty, "body.txt", Utils.BytesToMemoryStream(mimeEncoding.GetBytes(context.Message.TxtBody)))
                    End If
                    ' Set after success only; a failing stage leaves both this property and
                    ' appendedDisclaimer unchanged.
                    context.ProcessProperties.SetProperty("DisclaimerAlreadyAdded", True)
                    appendedDisclaimer = True

                    context.MessageReport.Info(My.Resources.PlainTextDisclaimerAdded, txtDisclaimerPath, IO.Path.GetFileNameWithoutExtension(txtDisclaimerPath))
                Catch ex As Exception

                    ' The exception is swallowed here so the RTF and HTML stages still run.
                    context.MessageReport.Error(ex, My.Resources.Error_FailedToAddPlainTextDisclaimer)
                    [Log].[Error](ex, "Failed to append text disclaimer to message.")

                    ' errors should not prevent message flow
                End Try
            End If

            If context.Message.ContainsRtfBody Then
                Try
                    ' Every "\line" gets this marker in front of it before processing, and
                    ' afterwards marker+"\line" is turned back into "\line". Any marker left alone
                    ' also becomes "\line", so a line break whose control word was lost is
                    ' restored. Example: "a\line b" becomes "aCIMPLINEMPMARKUP\line b"; if
                    ' processing yields "aCIMPLINEMPMARKUP b", the cleanup gives "a\line b".
                    Dim markerCharsLine = "CIMPLINEMPMARKUP"
                    Dim originalRTFDisclaimer As String = String.Empty
                    Dim preparedRTFDisclaimer As String = String.Empty
                    Dim rtfDisclaimerPath As String = Me.Disclaimer.RtfDisclaimer
                    If rtfDisclaimerPath.Contains("|") Then

                        originalRTFDisclaimer = rtfDisclaimerPath.Substring(rtfDisclaimerPath.LastIndexOf("|") + 1)

                        If Not originalRTFDisclaimer.ToLower.EndsWith(".rtf") Then originalRTFDisclaimer += ".rtf"
                        rtfDisclaimerPath = rtfDisclaimerPath.Substring(0, rtfDisclaimerPath.LastIndexOf("|"))
                        context.MessageReport.Debug("Rename RTF Disclaimer to: " & originalRTFDisclaimer)
                    End If
                    context.MessageReport.Info(My.Resources.MessageHasRtf)


                    ' RTF disclaimers are read as ISO-8859-1.
                    preparedRTFDisclaimer = cifilecache.ReadAllTextFromCache(rtfDisclaimerPath, False, EncodingUtils.GetEncoding("iso-8859-1")).ContentString

                    If cUser IsNot Nothing Then
                        Dim filename As String = rtfDisclaimerPath
                        If Not String.IsNullOrEmpty(originalRTFDisclaimer) Then
                            filename = originalRTFDisclaimer
                        End If
                        preparedRTFDisclaimer = MakeReplacementsBevoreConvert(myFormat.rtf, filename, preparedRTFDisclaimer, cUser, CISignSettings)
                    End If

                    If Not String.IsNullOrEmpty(Me.Disclaimer.RtfVariables) Then
                        context.MacroStringBuilder.BuildRtfString(preparedRTFDisclaimer, preparedRTFDisclaimer)

                        Dim variablesContent As String = cifilecache.ReadAllTextFromCache(Me.Disclaimer.RtfVariables, False, Nothing).ContentString

                        variablesContent = variablesContent.Replace("\line", markerCharsLine & "\line")
                        preparedRTFDisclaimer = preparedRTFDisclaimer.Replace("\line", markerCharsLine & "\line")

                        ' Links are taken out before variable processing and put back afterwards,
                        ' and only when at least one was found.
                        Dim LinkList = DisclaimerHelper.substituteLinksFromRtf(preparedRTFDisclaimer)

                        preparedRTFDisclaimer = svb.ProcessRtf(preparedRTFDisclaimer, variablesContent)

                        ' The pair is replaced first, so a marker that still precedes "\line" does
                        ' not produce a doubled "\line".
                        preparedRTFDisclaimer = preparedRTFDisclaimer.Replace(markerCharsLine & "\line", "\line")
                        preparedRTFDisclaimer = preparedRTFDisclaimer.Replace(markerCharsLine, "\line")

                        If LinkList IsNot Nothing AndAlso LinkList.Count > 0 Then preparedRTFDisclaimer = DisclaimerHelper.insertLinksIntoRtf(preparedRTFDisclaimer, LinkList)

                    End If

                    ' variables aus dem Disclaimer ersetzen
                    context.MacroStringBuilder.BuildRtfString(preparedRTFDisclaimer, preparedRTFDisclaimer)

                    ' The existing body is marked the same way, so the cleanup after appending
                    ' covers body and disclaimer alike.
                    Dim rtfBodyCopy As String = context.Message.RtfBody.Replace("\line", markerCharsLine & "\line")

                    If cUser IsNot Nothing Then
                        Dim filename As String = rtfDisclaimerPath
                        If Not String.IsNullOrEmpty(originalRTFDisclaimer) Then
                            filename = originalRTFDisclaimer
                        End If
                        preparedRTFDisclaimer = MakeReplacementsAfterConvert(myFormat.rtf, filename, preparedRTFDisclaimer, cUser, CISignSettings)
                    End If
                    ' Marking happens after the final replacements, so line breaks those
                    ' replacements introduce are covered too.
                    Dim rtfDisclCopy As String = preparedRTFDisclaimer.Replace("\line", markerCharsLine & "\line")

                    ' Links are removed from the disclaimer before appending and reinserted into
                    ' the combined body, then the markers are cleared across the whole body.
                    Dim LinkList2 = DisclaimerHelper.substituteLinksFromRtf(rtfDisclCopy)
                    Dim rtfBody = DisclaimerHelper.AppendRtfDisclaimer(rtfBodyCopy, rtfDisclCopy, Me.Disclaimer, context)

                    If LinkList2 IsNot Nothing AndAlso LinkList2.Count > 0 Then rtfBody = DisclaimerHelper.insertLinksIntoRtf(rtfBody, LinkList2)
                    rtfBody = rtfBody.Replace(markerCharsLine & "\line", "\line")
                    rtfBody = rtfBody.Replace(markerCharsLine, "\line")

                    context.Message.RtfBody = rtfBody

                    ' update sent items if required
                    If Me.UpdateSentItems AndAlso Not DisclaimerAlreadyAdded Then
                        ' The RTF body is stored as ASCII bytes, unlike the UTF-8 text and HTML
                        ' entries.
                        context.UpdateContainer.AddEntry(String.Empty, "body.rtf", Utils.BytesToMemoryStream(Encoding.ASCII.GetBytes(context.Message.RtfBody)))
                    End If

                    context.ProcessProperties.SetProperty("DisclaimerAlreadyAdded", True)

                    appendedDisclaimer = True

                    context.MessageReport.Info(My.Resources.RtfDisclaimerAdded, rtfDisclaimerPath, IO.Path.GetFileNameWithoutExtension(rtfDisclaimerPath))
                Catch ex As Exception

                    context.MessageReport.Error(ex, My.Resources.Error_FailedToAddRtfDisclaimer)
                    [Log].[Error](ex, "Failed to append rtf disclaimer to message.")

                    ' errors should not prevent message flow
                End Try
            End If

            ' The outer Try exists for its Finally block, which clears the per-call fields even
            ' when the inner Catch has handled an error.
            If context.Message.ContainsHtmlBody Then
                Try
                    Try
                        context.MessageReport.Info(My.Resources.MessageHasHtmlBody)

                        ' Must be set before any ReplaceImageSources call; without it, the
                        ' callback leaves every source unchanged.
                        _currentContext = context

                        Dim originalHTMDisclaimer As String = String.Empty
                        Dim preparedHTMDisclaimer As String = String.Empty
                        Dim htmDisclaimerPath As String = Me.Disclaimer.HtmlDisclaimer

                        If htmDisclaimerPath.Contains("|") Then
                            originalHTMDisclaimer = htmDisclaimerPath.Substring(htmDisclaimerPath.LastIndexOf("|") + 1)

                            If Not originalHTMDisclaimer.ToLower.EndsWith(".htm") Then originalHTMDisclaimer += ".htm"
                            htmDisclaimerPath = htmDisclaimerPath.Substring(0, htmDisclaimerPath.LastIndexOf("|"))
                            context.MessageReport.Debug("Rename HTM Disclaimer to: " & originalHTMDisclaimer)
                        End If
                        ' Taken from the path part, so images are looked up next to the disclaimer
                        ' file.
                        _imagePath = Directory.GetParent(htmDisclaimerPath).FullName
                        _attachDict = New Dictionary(Of String, String)
                        Dim htmSignature As String = String.Empty

                        htmSignature = cifilecache.ReadAllTextFromCache(htmDisclaimerPath, True, Nothing).ContentString

                        ' An empty disclaimer only triggers a warning; the stage carries on,
                        ' appends it and still sets the property.
                        If String.IsNullOrEmpty(htmSignature) Then
                            context.MessageReport.Warn("Cant parse disclaimer {0}", htmDisclaimerPath)
                        End If

                        context.Message.ReportFiles.GetOrAdd(String.Format("disclaimer_{0}.htm", Path.GetFileNameWithoutExtension(htmDisclaimerPath)), Encoding.UTF7.GetBytes(htmSignature))

                        If cUser IsNot Nothing Then
                            Dim filename As String = htmDisclaimerPath
                            If Not String.IsNullOrEmpty(originalHTMDisclaimer) Then
                                filename = originalHTMDisclaimer
                            End If
                            htmSignature = MakeReplacementsBevoreConvert(myFormat.htm, filename, htmSignature, cUser, CISignSettings)
                        End If

                        If Not String.IsNullOrEmpty(Disclaimer.HtmlVariables) Then
                            ' variables aus dem Disclaimer ersetzen
                            htmSignature = context.MacroStringBuilder.BuildHtmlString(htmSignature)
                            Dim variablesContent = cifilecache.ReadAllTextFromCache(Disclaimer.HtmlVariables, False, Nothing).ContentString
                            htmSignature = svb.ProcessHtml(htmSignature, variablesContent)


                            ' Images named by the variable content are embedded here. Because
                            ' _attachDict survives until the Finally block, the final pass below
                            ' does not attach the same file twice.
                            htmSignature = HtmlHelper.ReplaceImageSources(htmSignature, AddressOf ImgSourceEvaluatorProc)

                        End If

                        htmSignature = context.MacroStringBuilder.BuildHtmlString(htmSignature)

                        If cUser IsNot Nothing Then
                            Dim filename As String = htmDisclaimerPath
                            If Not String.IsNullOrEmpty(originalHTMDisclaimer) Then
                                filename = originalHTMDisclaimer
                            End If
                            htmSignature = MakeReplacementsAfterConvert(myFormat.htm, filename, htmSignature, cUser, CISignSettings)
                        End If

                        ' Runs after all replacements, so image paths produced by placeholders are
                        ' embedded as well.
                        htmSignature = HtmlHelper.ReplaceImageSources(htmSignature, AddressOf ImgSourceEvaluatorProc)
                        context.Message.ReportFiles.GetOrAdd(String.Format("disclaimer_{0}_prepared.htm", Path.GetFileNameWithoutExtension(htmDisclaimerPath)), Encoding.UTF7.GetBytes(htmSignature))

                        context.Message.HtmlBody = DisclaimerHelper.AppendHtmlDisclaimer(context.Message.HtmlBody, htmSignature, Me.Disclaimer, context)

                        ' update sent items if required
                        If Me.UpdateSentItems AndAlso Not DisclaimerAlreadyAdded Then
                            context.UpdateContainer.AddEntry(String.Empty, "body.html", Utils.BytesToMemoryStream(mimeEncoding.GetBytes(context.Message.HtmlBody)))
                        End If

                        context.ProcessProperties.SetProperty("DisclaimerAlreadyAdded", True)

                        appendedDisclaimer = True

                        context.MessageReport.Info(My.Resources.HtmlDisclaimerAdded, htmDisclaimerPath, IO.Path.GetFileNameWithoutExtension(htmDisclaimerPath))
                    Catch ex As Exception

                        context.MessageReport.Error(ex, My.Resources.Error_FailedToAddHtmlDisclaimer)
                        [Log].[Error](ex, "Failed to append html disclaimer to message.")

                        ' errors should not prevent message flow
                    End Try
                Finally

                    ' Cleared even after an error, so a later call cannot reuse this call's
                    ' attachment map or context.
                    If _attachDict IsNot Nothing Then _attachDict.Clear()
                    _attachDict = Nothing
                    _currentContext = Nothing
                    _imagePath = Nothing
                End Try
            End If

        Catch ex As Exception
            Throw
        Finally
            ' Restores the prefix saved before the delegate or header handling, whatever path was
            ' taken.
            context.MacroStringBuilder.MacroPrefix = currentPrefix
        End Try

        ' IIf returns Object, which is converted back to ActionResult on return.
        Return IIf(appendedDisclaimer, ActionResult.MessageChanged, ActionResult.Nothing)

    End Function

    ''' <summary>
    ''' Callback for HtmlHelper.ReplaceImageSources: it returns the replacement text for one image
    ''' source. A source is resolved under _imagePath, with "/" turned into "\"; for example,
    ''' "img/logo.png" with folder "C:\d" becomes "C:\d\img\logo.png". An existing file is attached
    ''' and replaced by "cid:&lt;id&gt;". A source that names no existing file, or is not a valid
    ''' path, is returned unchanged, as is any source outside the HTML stage, when the fields are
    ''' Nothing.
    ''' </summary>
    Private Function ImgSourceEvaluatorProc(match As Match) As String
        If _imagePath Is Nothing OrElse _currentContext Is Nothing OrElse _attachDict Is Nothing Then Return match.Value
        Dim imgFile As FileInfo
        Try
            imgFile = New FileInfo(_imagePath & "\" & match.Value.Replace("/", "\"))
            If Not imgFile.Exists Then Return match.Value
        Catch ex As Exception
            Return match.Value
        End Try

        If imgFile.Exists Then
            ' A file already embedded during this call reuses its content ID.
            If _attachDict.ContainsKey(imgFile.FullName) Then Return String.Format("cid:{0}", _attachDict(imgFile.FullName))

            Dim md5 As New System.Security.Cryptography.MD5CryptoServiceProvider
            Dim attach As New Attachment
            ' The name is made unique against the message's current attachments, and the content
            ' ID is derived from that name and the next attachment count.
            Dim attName = MessageHelper.GetUniqueAttachmentName(_currentContext.Message, imgFile.Name)
            attach.Filename = attName
            attach.LongFilename = attName
            attach.ContentId = MessageHelper.GetUniqueContentID(attach.LongFilename, _currentContext.Message.Attachments.Count + 1)
            attach.MimeTag = MimeTable.GetMimeTagByExtension(Path.GetExtension(attName))

            attach.AttachData = IO.File.ReadAllBytes(imgFile.FullName)
            attach.DisplayName = attName
            ' MD5 of the file bytes as a hex string, written to the sent-items info entry below.
            attach.MD5 = Utils.FormatHexString(md5.ComputeHash(attach.AttachData))

            _attachDict.Add(imgFile.FullName, attach.ContentId)
            _currentContext.Message.Attachments.Add(attach)
            ' These entries are written whenever UpdateSentItems is set, without the
            ' DisclaimerAlreadyAdded check that guards the body entries. The file goes under a new
            ' GUID key, with a GUID+".info" text entry next to it listing "cid:", "filename:" and
            ' "md5:" lines.
            If UpdateSentItems Then
                Dim key = Guid.NewGuid().ToString()
                Using ms = File.OpenRead(imgFile.FullName)
                    _currentContext.UpdateContainer.AddEntry("attachments", key.ToString, ms)
                End Using
                Dim sb As New Text.StringBuilder
                sb.AppendLine(String.Format("cid:{0}", attach.ContentId))
                sb.AppendLine(String.Format("filename:{0}", attach.Filename))
                sb.AppendLine(String.Format("md5:{0}", attach.MD5))
                _currentContext.UpdateContainer.AddEntry("attachments", key.ToString & ".info", Utils.BytesToMemoryStream(Encoding.UTF8.GetBytes(sb.ToString())))
            End If
            Return String.Format("cid:{0}", attach.ContentId)
        Else
            Return match.Value
        End If
    End Function

    ''' <summary>
    ''' An action without a Disclaimer counts as empty.
    ''' </summary>
    Public Overrides ReadOnly Property IsEmpty() As Boolean
        Get
            Return Disclaimer Is Nothing
        End Get
    End Property

    ''' <summary>
    ''' Maps the position to its resource text; a position other than the three listed leaves an
    ''' empty string in the description.
    ''' </summary>
    Protected Overrides Function GetDescription() As String
        Dim strPosition As String = String.Empty

        Select Case Disclaimer.Position
            Case DisclaimerPosition.Top
                strPosition = My.Resources.TopOfMessage
            Case DisclaimerPosition.Bottom
                strPosition = My.Resources.BottomOfMessage
            Case DisclaimerPosition.TextReplace
                strPosition = My.Resources.InsideMessage
        End Select

        Return String.Format(My.Resources.Action_AddDisclaimer_Description, strPosition, Disclaimer.TextDisclaimer, Disclaimer.HtmlDisclaimer, Disclaimer.RtfDisclaimer)
    End Function

    ''' <summary>
    ''' Converted to clsReplacements.myFormat by CType, which maps by numeric value, so these
    ''' numbers must match that enum.
    ''' </summary>
    Public Enum myFormat
        htm = 0
        rtf = 1
        txt = 2
    End Enum

    Private Class VariablesCache

        Public Function GetTextVariables(fileName As String) As List(Of SpecialVariablesBuilder.Variable)
            Return Nothing
        End Function

    End Class


    ''' <summary>
    ''' Fills file-name placeholders and runs the first set of clsReplacements steps before macro
    ''' expansion. myFileName is the name with its directory and extension stripped; for example,
    ''' "C:\d\Sales_AB.txt" gives "Sales_AB". A name without "." makes the second Substring throw;
    ''' this method does not catch it, so the calling stage reports the failure.
    ''' </summary>
    Private Function MakeReplacementsBevoreConvert(ByVal myExtension As myFormat, ByVal FilenameSave As String, ByVal g As String, ByVal cUser As CIUser, ByVal mySettings As clsCISignSettings) As String

        Dim myFileName As String = FilenameSave.Substring(FilenameSave.LastIndexOf("\") + 1)
        myFileName = myFileName.Substring(0, myFileName.LastIndexOf("."))

        ' Entities for the seven German characters are decoded so the replacement steps see plain
        ' characters; MakeReplacementsAfterConvert encodes them back to named entities at the end.
        If myExtension = myFormat.htm Then
            'Anscheinend wird bei uns das "ß" nicht korrekt übergeben. Vermutung: Falsches Encoding.

            g = g.Replace("&szlig;", "ß").Replace("&auml;", "ä").Replace("&Auml;", "Ä").Replace("&ouml;", "ö").Replace("&Ouml;", "Ö").Replace("&uuml;", "ü").Replace("&Uuml;", "Ü")
            g = g.Replace("&#223;", "ß").Replace("&#228;", "ä").Replace("&#196;", "Ä").Replace("&#246;", "ö").Replace("&#214;", "Ö").Replace("&#252;", "ü").Replace("&#220;", "Ü")
        End If

        'Ersetzung @@r2cOfFile --> Letzten 2 Stellen des Dateinamens
        Try
            ' "Sales_AB" gives "AB". A name shorter than two characters throws, and the empty
            ' Catch leaves the placeholder in the text.
            Dim _2Char As String = myFileName.Substring(myFileName.Length - 2, 2)
            ' The variant with a trailing space is replaced first, so the space after a
            ' placeholder is consumed: "@@r2cOfFile x" becomes "ABx".
            g = g.Replace("@@r2cOfFile ", _2Char)
            g = g.Replace("@@r2cOfFile", _2Char)
        Catch ex As Exception

        End Try

        'Ersetzung @@l2cOfFile --> Erste 2 Stellen des Dateinamens
        Try
            ' "Sales_AB" gives "Sa". Unlike the r2c case, a failure here removes the placeholder.
            Dim _2Char As String = myFileName.Substring(0, 2)
            g = g.Replace("@@l2cOfFile ", _2Char)
            g = g.Replace("@@l2cOfFile", _2Char)
        Catch ex As Exception
            Log.Debug("ERROR l2c EX: " & ex.ToString)
            g = g.Replace("@@l2cOfFile", "")
        End Try


        ' Dateiname_Anfang/Ende   (mySigDateiname)

        Dim mySigDateiname0, mySigDateiname1, mySigDateiname2 As String
        mySigDateiname0 = myFileName
        mySigDateiname1 = myFileName
        mySigDateiname2 = myFileName

        ' period start
        ' ----------------
        Try
            Dim searchChar As Integer = 0

            ' Text before the first start separator; with "_" as the separator, "Sales_AB" gives
            ' "Sales". Without a separator, the whole name is used here, whereas the after-convert
            ' pass inserts an empty string.
            searchChar = mySigDateiname0.IndexOf(CISignSettings.INI_SepStart)

            If searchChar > -1 Then
                mySigDateiname0 = mySigDateiname0.Substring(0, searchChar)
                g = g.Replace("@@xPsOfFile ", mySigDateiname0)
                g = g.Replace("@@xPsOfFile", mySigDateiname0)
            Else
                g = g.Replace("@@xPsOfFile", myFileName) ' daten aus dem Dateinamen raus !!!
            End If
        Catch ex As Exception
            Log.Debug("ERROR xPsOfFile EX: " & ex.ToString)
            g = g.Replace("@@xPsOfFile", "")
        End Try

        ' period center + end
        ' ----------------
        Try
            Dim searchCharS As Integer = 0
            ' The text after the first middle-start separator, up to the next middle-end
            ' separator. Substring(searchCharS + 1) skips exactly one character. If both
            ' separators were "_", "A_B_C" would give "B_C" and then "B". If either separator is
            ' missing, the placeholder is removed.
            searchCharS = mySigDateiname1.IndexOf(CISignSettings.INI_SepMidS)

            If searchCharS > -1 Then
                mySigDateiname1 = mySigDateiname1.Substring(searchCharS + 1)
                Dim searchCharE As Integer = mySigDateiname1.IndexOf(CISignSettings.INI_SepMidE)

                If searchCharE > -1 Then
                    mySigDateiname1 = mySigDateiname1.Substring(0, searchCharE)

                    g = g.Replace("@@xPcOfFile ", mySigDateiname1)
                    g = g.Replace("@@xPcOfFile", mySigDateiname1)
                Else
                    g = g.Replace("@@xPcOfFile", "")
                End If
            Else
                g = g.Replace("@@xPcOfFile", "")
            End If
        Catch ex As Exception
            Log.Debug("ERROR xPcOfFile EX: " & ex.ToString)
            g = g.Replace("@@xPcOfFile", "")
        End Try

        ' # end
        ' ----------------
        Try
            Dim searchChar As Integer = 0
            ' The text after the last end separator; with "_", "A_B_C" gives "C".
            searchChar = mySigDateiname2.LastIndexOf(CISignSettings.INI_SepEnd)

            If searchChar > -1 Then
                mySigDateiname2 = mySigDateiname2.Substring(searchChar + 1)

                g = g.Replace("@@xPeOfFile ", mySigDateiname2)
                g = g.Replace("@@xPeOfFile", mySigDateiname2)
            Else
                g = g.Replace("@@xPeOfFile", "")
            End If
        Catch ex As Exception
            Log.Debug("ERROR xPeOfFile EX: " & ex.ToString)
            g = g.Replace("@@xPeOfFile", "")
        End Try

        'nach dem Einlesen rbcf
        g = clsReplacements.ReplaceByRbCfG(g, myFileName, cUser, Nothing, mySettings)

        ' The remaining steps run in a fixed order: configured replacements, format-specific
        ' replacements, removal of empty parts, member or OU rules, then dates.
        g = clsReplacements.ReplaceFormatRbc(g, myFileName, CType(myExtension, clsReplacements.myFormat), cUser, mySettings)

        ' Delete wenn empty
        g = clsReplacements.DeleteIfEmpty(g, cUser, mySettings)

        g = clsReplacements.ReplaceByMemberOrOU(g, cUser, mySettings)

        'DATUM:----------------------------------------------------------------------------------
        g = clsReplacements.ReplaceByDate(g, String.Empty, cUser, mySettings)

        Return g

    End Function

    ''' <summary>
    ''' Second replacement pass, run after macro expansion. The whole body sits in one Try: a
    ''' failure is logged at debug level and g is returned with whatever replacements were already
    ''' applied.
    ''' </summary>
    Private Function MakeReplacementsAfterConvert(ByVal myExtension As myFormat, ByVal FilenameSave As String, ByVal g As String, ByVal cUser As CIUser, ByVal mySettings As clsCISignSettings) As String

        Try

            Dim myFileName As String = FilenameSave.Substring(FilenameSave.LastIndexOf("\") + 1)
            myFileName = myFileName.Substring(0, myFileName.LastIndexOf("."))

            If myExtension = myFormat.htm Then
                'Anscheinend wird bei uns das "ß" nicht korrekt übergeben. Vermutung: Falsches Encoding.

                g = g.Replace("&szlig;", "ß").Replace("&auml;", "ä").Replace("&Auml;", "Ä").Replace("&ouml;", "ö").Replace("&Ouml;", "Ö").Replace("&uuml;", "ü").Replace("&Uuml;", "Ü")
                g = g.Replace("&#223;", "ß").Replace("&#228;", "ä").Replace("&#196;", "Ä").Replace("&#246;", "ö").Replace("&#214;", "Ö").Replace("&#252;", "ü").Replace("&#220;", "Ü")
            End If

            'Ersetzung @@r2cOfFile --> Letzten 2 Stellen des Dateinamens
            Try
                Dim _2Char As String = myFileName.Substring(myFileName.Length - 2, 2)
                g = g.Replace("@@r2cOfFile ", _2Char)
                g = g.Replace("@@r2cOfFile", _2Char)
            Catch ex As Exception

            End Try

            'Ersetzung @@l2cOfFile --> Erste 2 Stellen des Dateinamens
            Try
                Dim _2Char As String = myFileName.Substring(0, 2)
                g = g.Replace("@@l2cOfFile ", _2Char)
                g = g.Replace("@@l2cOfFile", _2Char)
            Catch ex As Exception
                Log.Debug("ERROR l2c EX: " & ex.ToString)
                g = g.Replace("@@l2cOfFile", "")
            End Try


            ' Dateiname_Anfang/Ende   (mySigDateiname)

            Dim mySigDateiname0, mySigDateiname1, mySigDateiname2 As String
            mySigDateiname0 = myFileName
            mySigDateiname1 = myFileName
            mySigDateiname2 = myFileName

            ' period start
            ' ----------------
            Try
                Dim searchChar As Integer = 0

                searchChar = mySigDateiname0.IndexOf(CISignSettings.INI_SepStart)

                If searchChar > -1 Then
                    mySigDateiname0 = mySigDateiname0.Substring(0, searchChar)
                    g = g.Replace("@@xPsOfFile ", mySigDateiname0)
                    g = g.Replace("@@xPsOfFile", mySigDateiname0)
                Else
                    ' Unlike the before-convert pass, a missing start separator removes the
                    ' placeholder here.
                    g = g.Replace("@@xPsOfFile", "") ' daten aus dem Dateinamen raus !!!
                End If
            Catch ex As Exception
                Log.Debug("ERROR xPsOfFile EX: " & ex.ToString)
                g = g.Replace("@@xPsOfFile", "")
            End Try

            ' period center + end
            ' ----------------
            Try
                Dim searchCharS As Integer = 0
                searchCharS = mySigDateiname1.IndexOf(CISignSettings.INI_SepMidS)

                If searchCharS > -1 Then
                    mySigDateiname1 = mySigDateiname1.Substring(searchCharS + 1)
                    Dim searchCharE As Integer = mySigDateiname1.IndexOf(CISignSettings.INI_SepMidE)

                    If searchCharE > -1 Then
                        mySigDateiname1 = mySigDateiname1.Substring(0, searchCharE)

                        g = g.Replace("@@xPcOfFile ", mySigDateiname1)
                        g = g.Replace("@@xPcOfFile", mySigDateiname1)
                    Else
                        g = g.Replace("@@xPcOfFile", "")
                    End If
                Else
                    g = g.Replace("@@xPcOfFile", "")
                End If
            Catch ex As Exception
                Log.Debug("ERROR xPcOfFile EX: " & ex.ToString)
                g = g.Replace("@@xPcOfFile", "")
            End Try

            ' # end
            ' ----------------
            Try
                Dim searchChar As Integer = 0
                searchChar = mySigDateiname2.LastIndexOf(CISignSettings.INI_SepEnd)

                If searchChar > -1 Then
                    mySigDateiname2 = mySigDateiname2.Substring(searchChar + 1)

                    g = g.Replace("@@xPeOfFile ", mySigDateiname2)
                    g = g.Replace("@@xPeOfFile", mySigDateiname2)
                Else
                    g = g.Replace("@@xPeOfFile", "")
                End If
            Catch ex As Exception
                Log.Debug("ERROR xPeOfFile EX: " & ex.ToString)
                g = g.Replace("@@xPeOfFile", "")
            End Try

            'nach dem Einlesen rbcf
            g = clsReplacements.ReplaceByRACfG(g, myFileName, cUser, mySettings)

            g = clsReplacements.ReplaceFormatRac(g, myFileName, CType(myExtension, clsReplacements.myFormat), cUser, mySettings)

            If myExtension = myFormat.txt Then
                ' Fill placeholders are expanded only for plain text, repeating until no "@@Fill("
                ' is left.
                While InStr(g, "@@Fill(") > 0
                    g = clsReplacements.ReplaceFillVarInTXT(g)
                End While
            End If

            g = g.Replace("@@empty ", "") ' In TXT dürfen keine Leerzeichen nach @@empty kommen!
            g = g.Replace("@@empty", "") ' In TXT dürfen keine Leerzeichen nach @@empty kommen!
            ' "@@empty" is removed along with one following space, then "##empty" is handled per
            ' format by clsReplacements.
            g = clsReplacements.ReplaceByType(CType(myExtension, clsReplacements.myFormat), g, "##empty")

            If myExtension = myFormat.htm Then
                ' Re-encodes the characters decoded at the start as named entities, so the HTML
                ' disclaimer leaves this method with entities again.
                g = g.Replace("ß", "&szlig;").Replace("ä", "&auml;").Replace("Ä", "&Auml;").Replace("ö", "&ouml;").Replace("Ö", "&Ouml;").Replace("ü", "&uuml;").Replace("Ü", "&Uuml;")

                If myFileName.StartsWith("__") Then
                    ' Automatisch generierte Sonderzeichen Signatur ohne Bilder wird nicht gebraucht.
                End If
            End If
        Catch ex As Exception
            Log.Debug("Error EditFile: " & FilenameSave & " " & ex.Message)
        End Try

        Return g

    End Function

    Private Structure Replacement
        Public OriginalValue As String
        Public NewValue As String
    End Structure

End Class
