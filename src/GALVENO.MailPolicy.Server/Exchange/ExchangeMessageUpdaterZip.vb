' Moves the results of mail-policy processing back into a message that was already sent, reading a
' zip package and writing its headers, bodies and inline attachments onto the matching Sent Items
' message. UpdateMessage picks a route. With an on-premises server it gets a cached per-mailbox
' EWS service (autodiscover, impersonation, version probe), finds the message and calls
' UpdateItem. With cloud settings it takes a cached token, searches the message through Graph and
' patches the body and attachments there. A shared dictionary of services is kept alive by a
' one-minute timer that runs a background worker, and entries whose ping fails are dropped.
Imports GALVENO.MailPolicy.Core.Eventing
Imports GALVENO.MailPolicy.Core.Logging
Imports GALVENO.MailPolicy.Core
Imports System.Net.Http
Imports Microsoft.Identity.Client
Imports System.Linq.Expressions
Imports GALVENO.MailPolicy.Core.HtmlAgilityPack
Imports Independentsoft.Exchange.Autodiscover
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Threading
Imports Independentsoft.Exchange
Imports Microsoft.Graph

Namespace Exchange

    Public Class ExchangeMessageUpdaterZip
        Implements IMessageUpdater

        ''' <summary>
        ''' Shared logger used by the shared methods, and the value that the per-call Log is reset
        ''' to when each UpdateMessage call ends.
        ''' </summary>
        Private Shared StaticLog As ILogger = LogManager.GetLogger("MessageUpdater")
        ''' <summary>
        ''' Replaced inside UpdateMessage by a LogSet that also writes to the context log and a
        ''' temporary buffer, then set back to StaticLog in the Finally block. Every method called
        ''' from UpdateMessage writes through this field.
        ''' </summary>
        Private Log As ILogger = LogManager.GetLogger("MessageUpdater")
        ''' <summary>
        ''' Server version found by the most recent version probe. It is shared across all mailboxes
        ''' and overwritten each time a new mailbox service is created.
        ''' </summary>
        Public Shared Property ExchangeVersion As RequestServerVersion? = Nothing
        ''' <summary>
        ''' Cache of ready EWS services keyed by the mailbox string taken from the context. Entries
        ''' are added in GetMailboxServiceForEws. They are removed when an update throws or when the
        ''' polling worker fails to reach the mailbox, so the next call builds them again.
        ''' </summary>
        Private Shared Services As New Concurrent.ConcurrentDictionary(Of String, MailboxService)

        ''' <summary>
        ''' Holds what one mailbox needs for EWS calls: the configured service, the impersonated
        ''' mailbox, and the Sent Items folder id bound to that mailbox, which both the searches and
        ''' the polling ping use.
        ''' </summary>
        Private Class MailboxService
            Public Property Service As Independentsoft.Exchange.Service
            Public Property Mailbox As Independentsoft.Exchange.Mailbox
            Public Property SentFolder As Independentsoft.Exchange.StandardFolderId
        End Class


        ''' <summary>
        ''' Probes the server with a FindFolder call and turns the version numbers in the response
        ''' into a RequestServerVersion. If the response is Nothing, all four numbers stay 0, and
        ''' the shared overload maps major 0 to Exchange2010_SP2.
        ''' </summary>
        Public Function HandleExchangeVersion(service As Independentsoft.Exchange.Service) As RequestServerVersion
            Logging.Debug(StaticLog, String.Format("Get restriction for Server-Version"))
            Dim versionMajor As Integer, versionMinor As Integer, majorBuildNumber As Integer, minorBuildNumber As Integer
            ' Any request works for the probe because only the ServerVersionInfo carried by the
            ' response is read. Here it asks for mail folders under the mailbox root.
            Dim restriction As New IsEqualTo(FolderPropertyPath.FolderClass, FolderClass.MailFolder)
            Logging.Debug(StaticLog, String.Format("Get restriction for Server-Version 1 - " & service.Url))
            Dim findFolderResponse As FindFolderResponse = service.FindFolder(StandardFolder.MailboxRoot, restriction)
            If findFolderResponse Is Nothing Then
                Logging.Debug(StaticLog, String.Format("Get restriction for Server-Version 2: FFR NOTHING"))
            Else
                Logging.Debug(StaticLog, String.Format("Get restriction for Server-Version 2:" & findFolderResponse.XmlMessage))
            End If

            ' Unset Integers default to 0, so when there is no response the version numbers fall
            ' back to the major-0 case below.
            If findFolderResponse IsNot Nothing Then
                Logging.Debug(StaticLog, String.Format("Get restriction for Server-Version 3"))
                versionMajor = findFolderResponse.ServerVersionInfo.MajorVersion
                versionMinor = findFolderResponse.ServerVersionInfo.MinorVersion
                majorBuildNumber = findFolderResponse.ServerVersionInfo.MajorBuildNumber
                minorBuildNumber = findFolderResponse.ServerVersionInfo.MinorBuildNumber
                Logging.Debug(StaticLog, String.Format("HandleExchangeVersion - Major: {0} Minor: {1} MajorBuild: {2} MinorBuild {3}", versionMajor, versionMinor, majorBuildNumber, minorBuildNumber))
            Else
                Logging.Debug(StaticLog, String.Format("Findfolderresponce is nothing!"))
            End If

            Logging.Debug(StaticLog, String.Format("Get restriction for Server-Version 4"))
            Return HandleExchangeVersion(versionMajor, versionMinor, majorBuildNumber, minorBuildNumber)
        End Function

        ''' <summary>
        ''' Maps server version numbers to the request version sent on later calls. Examples: 14.1
        ''' gives Exchange2010_SP1; 15.0 with build 847 or higher gives V2013_SP1; 15.0 with build
        ''' 620 gives V2013; 15.2 gives Exchange2016; 16 gives V2013.
        ''' </summary>
        Public Shared Function HandleExchangeVersion(ExchangeversionMajor As Integer, ExchangeversionMinor As Integer, ExchangeVersionMajorBuildNumber As Integer, ExchangeVersionMinorBuildNumber As Integer) As RequestServerVersion

            ' Starting value, kept whenever no branch assigns one. For example, major 15 with a
            ' negative minor matches neither inner case and returns Exchange2007_SP1.
            Dim result = RequestServerVersion.Exchange2007_SP1
            Try
                Select Case ExchangeversionMajor
                    ' Zero is what the instance overload passes when the probe got no response.
                    Case 0
                        Logging.Debug(StaticLog, "HandleExchangeVersion 0")
                        result = RequestServerVersion.Exchange2010_SP2
                    Case 1 To 13
                        Logging.Debug(StaticLog, "HandleExchangeVersion 1 to 13")
                        result = RequestServerVersion.Exchange2007_SP1
                    Case 14
                        Logging.Debug(StaticLog, "HandleExchangeVersion 14")
                        Try
                            Select Case ExchangeversionMinor
                                Case 0
                                    Logging.Debug(StaticLog, "HandleExchangeVersion 14-0")
                                    result = RequestServerVersion.Exchange2010
                                Case 1 'Exchange2010SP1 is today only available to check with version number 14!
                                    Logging.Debug(StaticLog, "HandleExchangeVersion 14-1")
                                    result = RequestServerVersion.Exchange2010_SP1
                                Case 2
                                    Logging.Debug(StaticLog, "HandleExchangeVersion 14-2")
                                    result = RequestServerVersion.Exchange2010_SP2
                                Case Else
                                    Logging.Debug(StaticLog, "HandleExchangeVersion 14-ELSE")
                                    result = RequestServerVersion.Exchange2010_SP2
                            End Select
                        Catch ex As Exception
                            Logging.Debug(StaticLog, "ERROR HandleExchangeVersion 14 ex:" & ex.Message)
                            result = RequestServerVersion.Exchange2010_SP2
                        End Try
                    Case 15
                        Select Case ExchangeversionMinor
                            Case 0
                                Select Case ExchangeVersionMajorBuildNumber
                                    ' Only the major build number decides between the two 2013
                                    ' levels. The minor build number is not used anywhere in this
                                    ' method.
                                    Case Is >= 847
                                        Logging.Debug(StaticLog, "HandleExchangeVersion 15.0 >= 847: " & ExchangeVersionMajorBuildNumber)
                                        result = RequestServerVersion.V2013_SP1
                                    Case Else
                                        Logging.Debug(StaticLog, "HandleExchangeVersion 15.0 else: " & ExchangeVersionMajorBuildNumber)
                                        result = RequestServerVersion.V2013
                                End Select
                            ' Any minor version above 0 under major 15 is treated as Exchange2016,
                            ' so 15.1 and 15.2 both land here.
                            Case Is > 0
                                Logging.Debug(StaticLog, "HandleExchangeVersion 15.1")
                                result = RequestServerVersion.Exchange2016
                        End Select

                    ' Majors above 15, and negative majors, fall back to V2013.
                    Case Else
                        Logging.Debug(StaticLog, "HandleExchangeVersion ELSE")
                        result = RequestServerVersion.V2013

                End Select
            Catch ex As Exception
                Logging.Debug(StaticLog, "ERROR HandleExchangeVersion ex:" & ex.Message)
                ' Anything thrown during mapping falls back to Exchange2010_SP2 instead of failing
                ' service creation.
                result = RequestServerVersion.Exchange2010_SP2
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Runs an autodiscover lookup against the given server and returns the EWS URL of the
        ''' mailbox, or an empty string when nothing usable comes back. One redirectAddr answer is
        ''' followed. A second redirect is not followed, and the URL of that answer is returned as
        ''' is.
        ''' </summary>
        Private Function GetAutoDiscoverOutlookInfoNWCred(credential As NetworkCredential, server As String, mailbox As String) As String
            Logging.Debug(StaticLog, $"---Autodiscover START - unsing server: {server}; mailbox: {mailbox}")
            Dim restUrl = $"https://{server}/autodiscover/autodiscover.xml"
            Dim returnValueExchangeServer As String = String.Empty
            Logging.Debug(StaticLog, "Autodiscover URL: " & restUrl)
            Dim autodiscoverService = New AutodiscoverService(restUrl, credential)
            Dim outlookProvider As OutlookProvider = Nothing

            ' For hosts containing outlook.com the first lookup is skipped, so outlookProvider
            ' stays Nothing, the method returns an empty string and the caller keeps its
            ' settings-based URL.
            If Not server.ToLower().Contains("outlook.com") Then

                Try
                    ' Failures of the first lookup are only logged, and the method goes on as if
                    ' no provider had been returned.
                    outlookProvider = autodiscoverService.AutodiscoverOutlookProvider(mailbox)
                Catch ex As Exception
                    Logging.Debug(StaticLog, "ERROR: Exception in get AutodiscoverOutlookProvider: " & ex.ToString())
                End Try
            Else
                Logging.Debug(StaticLog, "Server Contains outlook.com so first local use of Autodiscover skipped")
            End If

            If outlookProvider IsNot Nothing Then
                Logging.Debug(StaticLog, "outlookProvider Action: " & outlookProvider.Account.Action)
                Logging.Debug(StaticLog, "outlookProvider RedirectEmailAddress: " & outlookProvider.Account.RedirectEmailAddress)
                Logging.Debug(StaticLog, "outlookProvider RedirectUrl: " & outlookProvider.Account.RedirectUrl)

            End If

            ' The Action is compared case-insensitively. On redirectAddr the lookup is repeated
            ' once with the redirect address, and that answer replaces the first one.
            If (outlookProvider IsNot Nothing AndAlso outlookProvider.Account.Action.ToLower() = "redirectAddr".ToLower()) Then
                Logging.Debug(StaticLog, "redirectAddr detected - get AutodiscoverOutlookProvider for Mailbox: " & outlookProvider.Account.RedirectEmailAddress)
                Try
                    outlookProvider = autodiscoverService.AutodiscoverOutlookProvider(outlookProvider.Account.RedirectEmailAddress)
                Catch ex As Exception
                    Logging.Debug(StaticLog, "redirect ERROR: Exception in get AutodiscoverOutlookProvider: " & ex.ToString())
                End Try
            End If
            Try

#Region "Autodiscover results exchange"

                Dim userdata As Independentsoft.Exchange.Autodiscover.User
                Dim accountData As Independentsoft.Exchange.Autodiscover.Account
                Dim exchangeProtocol As ExchangeProtocol

                ' User data is read only for logging. The returned value comes from the account's
                ' ExchangeProtocol alone.
                If outlookProvider IsNot Nothing AndAlso outlookProvider.User IsNot Nothing Then
                    userdata = outlookProvider.User
                    Logging.Debug(StaticLog, "DisplayName = " & userdata.DisplayName)
                End If

                If outlookProvider IsNot Nothing AndAlso outlookProvider.Account IsNot Nothing Then
                    accountData = outlookProvider.Account
                    exchangeProtocol = accountData.ExchangeProtocol
                    Dim webProtocol As WebProtocol = accountData.WebProtocol
                    If exchangeProtocol IsNot Nothing Then
                        Logging.Debug(StaticLog, "Server = " & exchangeProtocol.Server)
                        Logging.Debug(StaticLog, "ServerDN = " & exchangeProtocol.ServerDN)
                        Logging.Debug(StaticLog, "ActiveDirectory = " & exchangeProtocol.ActiveDirectory)
                        ' This is the only assignment of the return value. If the account has no
                        ' ExchangeProtocol, the result stays empty.
                        returnValueExchangeServer = exchangeProtocol.ExchangeWebServiceUrl
                        Logging.Debug(StaticLog, "ExchangeWebServiceUrl = " & exchangeProtocol.ExchangeWebServiceUrl)

                    End If


                    ' The web access URLs in the internal and external sections are logged for
                    ' diagnosis and have no effect on the result.
                    If webProtocol IsNot Nothing Then
                        If webProtocol.InternalAccess IsNot Nothing Then
                            For Each accessUrl In webProtocol.InternalAccess.OutlookWebAccessUrls
                                Logging.Debug(StaticLog, $"OWA internal Url = {accessUrl.Url}; Authentication: {String.Join(",", accessUrl.AuthenticationMethods)}")
                            Next
                        End If

                        If webProtocol.ExternalAccess IsNot Nothing Then
                            For Each accessUrl In webProtocol.ExternalAccess.OutlookWebAccessUrls
                                Logging.Debug(StaticLog, $"OWA external Url = {accessUrl.Url}; Authentication: {String.Join(",", accessUrl.AuthenticationMethods)}")
                            Next
                        End If
                    End If

                End If
#End Region
                Logging.Debug(StaticLog, "---Autodiscover Outlook END - Return value: " & returnValueExchangeServer)
                Return returnValueExchangeServer
            Catch ex As AutodiscoverException
                ' Autodiscover and web errors raised while reading the results are rethrown as a
                ' plain Exception that carries only the message text. The caller catches this and
                ' keeps its default URL.
                Logging.Debug(StaticLog, "Error: " & ex.Message)
                Throw New Exception(ex.Message.ToString)
            Catch ex As WebException
                Logging.Debug(StaticLog, "Error: " & ex.Message)
                Throw New Exception(ex.Message.ToString)
            End Try
        End Function




        ''' <summary>
        ''' Tells whether an item class must be skipped. The test is a case-insensitive substring
        ''' match, not a prefix match. For example, "IPM.ExtendedRule.Message" gives True,
        ''' "IPM.Note" gives False, and a blank or Nothing class gives False, so the message is
        ''' processed.
        ''' </summary>
        Public Shared Function IsUpdaterClassUnsupported(messageClass As String) As Boolean

            ' The allow-list is empty, so its check below can never return early. Classes added
            ' here would be processed even if they also contain an unsupported fragment, because
            ' this list is checked first.
            Dim supportedPrefixes As String() = New String() {}
            ' Rule and out-of-office template messages, matched anywhere in the class string.
            Dim unsupportedPrefixes As String() = {"IPM.Rule.Version2.Message", "IPM.ExtendedRule.Message", "IPM.Note.Rules.OofTemplate.Microsoft"}

            If String.IsNullOrWhiteSpace(messageClass) Then
                Return False
            End If

            If supportedPrefixes.Any(Function(p) messageClass.ToLower().Contains(p.ToLower())) Then
                Return False
            End If
            If unsupportedPrefixes.Any(Function(p) messageClass.ToLower().Contains(p.ToLower())) Then
                Return True
            End If
            Return False 'Send it
        End Function

        ''' <summary>
        ''' Entry point for one update attempt. It returns True when the message was updated or
        ''' deliberately skipped, and False when it was not found or an error occurred. Any
        ''' exception is caught here and turned into False, with the collected log stored in
        ''' context.LastError.
        ''' </summary>
        Public Function UpdateMessage(context As IUpdaterContext) As Boolean Implements IMessageUpdater.UpdateMessage
            Dim result As Boolean = False
            Dim mailbox As String = context.Mailbox
            ' Buffer that collects this call's log lines so they can be copied into
            ' context.LastError when the call fails.
            Dim tempLog = New StringBuilderLog
            ' Log now writes to both the context log and the buffer until the Finally block resets
            ' it.
            Log = New LogSet(context.Log, tempLog)
            Try
                'Check if we should to go to O365 directly
                If Settings.Instance.AutoDiscoverUrl.ToLower().Contains("outlook.office") OrElse Settings.Instance.AutoDiscoverUrl.ToLower().Contains("partner.outlook.cn") Then 'Will we go to O365 directly?
                    ' A cloud autodiscover host means the EWS route is never tried for this call.
                    Log.Debug($"UpdateMessage: AutoDiscoverUrl is set to O365. Try update message over O365.")
                    ' Blocks on the async Graph update. Its errors are already turned into False
                    ' inside TryUpdateMessageInO365.
                    result = TryUpdateMessageInO365(context).Result
                Else
                    Log.Debug($"UpdateMessage: Try update message over Exchange OnPrem.")

                    ' Returns Nothing when service creation throws. That sends control to the
                    ' cloud fallback in the Else branch.
                    Dim mbService = GetMailboxServiceForEws(context)

                    ' The null-conditional makes a missing MailboxService and a MailboxService
                    ' without a service take the same path.
                    If mbService?.Service IsNot Nothing Then

                        Log.Debug("Starting update message '{0}'. Properties: {1}", context.Properties("Subject"), String.Join("; ", context.Properties.ToList().Select(Function(f) $"{f.Key}: {f.Value}").ToArray()))

                        ' Change saving message metadata by reading updater file instead of using ComObject
                        Dim item As Independentsoft.Exchange.Item = Nothing


                        ' The first four attempts search by Internet message id. From the fifth
                        ' attempt on, the search uses a time window plus subject and thread
                        ' headers instead. For example, with three recorded attempts the id search
                        ' is still used.
                        If context.Attempts.Count < 4 Then
                            'First attempts: try to find by message-id
                            item = SearchByMessageId(mbService, context)

                        Else
                            'IF these all before attemps didn't find any message we will try to find message by specific parameters: thread-topic, thread-index etc.
                            item = SearchByProperties(mbService, context)
                        End If

                        ' A Nothing item returns False, so the caller can try again later and move
                        ' closer to the property search.
                        If item IsNot Nothing Then
                            ' Skipped classes return True so the message counts as handled and is
                            ' not retried.
                            If IsUpdaterClassUnsupported(item.ItemClass) Then
                                Log.Debug("Message class is unsuported to update: {0}. Message will be skipped", item.ItemClass)
                                result = True
                                Return True
                            End If

                            If MessageProcessor2.IsClassUnsupported(item.ItemClass) Then
                                Log.Debug("Message class is unsuported to update: {0}. Message will be skipped", item.ItemClass)
                                result = True
                                Return True
                            End If


                            ' Any exception from UpdateItem goes to the Catch below, which removes
                            ' the cached service and returns False.
                            UpdateItem(item, mbService, context)
                            result = True
                        Else
                            Log.Debug($"Nothing found")
                            result = False
                        End If
                    Else
                        ' We will try to update O365 in the case if EWS couldn't get service
                        If Not String.IsNullOrEmpty(Settings.Instance.CloudTenantId) AndAlso
                                Not String.IsNullOrEmpty(Settings.Instance.CloudClientId) AndAlso
                                 Not String.IsNullOrEmpty(Settings.Instance.CloudClientSecret) Then
                            ' All three cloud settings must be set, which is the same check
                            ' TryUpdateMessageInO365 makes first. If any is missing, result stays
                            ' False.
                            Log.Debug($"UpdateMessage: O365 updater is configured. Try update message over O365")
                            result = TryUpdateMessageInO365(context).Result
                        End If

                    End If
                End If


            Catch ex As Exception
                ' The subject, sender and recipients are read from the context properties so the
                ' warning identifies the message even when the item was never found.
                Dim errorString = String.Format("Failed to update message Subject:{0}; From:{1}; To:{2}", context.Properties.GetStringProperty("subject"), context.Properties.GetStringProperty("from"), context.Properties.GetStringProperty("to"))
                Log.Warn(ex, errorString)

                Log.Debug("Ensure that Exchange ApplicationImpersonation role is granted for user ""{0}""", context.Credentials.UserName)
                Log.Debug("To apply full mailbox access run next cmdlets in Exchange Shell:")

                ' Everything logged during this call, including the hint lines above, becomes the
                ' error text the caller sees.
                context.LastError = tempLog.ToString
                result = False
                Dim tmp As MailboxService = Nothing
                ' Drops the cached service so that the next attempt runs autodiscover and the
                ' version probe again, instead of reusing a service that may be broken.
                Services.TryRemove(mailbox, tmp)
            Finally
                ' Restores the shared logger. Log is an instance field that each call replaces, so
                ' calls that run at the same time on one instance share whichever value was set
                ' last.
                Log = StaticLog
            End Try

            Return result
        End Function

#Region "Basic"

        ''' <summary>
        ''' Returns the cached service for the mailbox, or builds one. It resolves the URL
        ''' (autodiscover result, else a default), configures impersonation, detects the server
        ''' version, caches the result and starts the keep-alive timer. It returns Nothing if
        ''' building throws.
        ''' </summary>
        Private Function GetMailboxServiceForEws(context As IUpdaterContext) As MailboxService
            Dim mailbox = context.Mailbox
            Dim mbService As MailboxService = Nothing
            ' A missing key leaves mbService as Nothing, which triggers creation below.
            Services.TryGetValue(mailbox, mbService)

            If mbService Is Nothing Then
                Log.Debug("Opening exchange service with GALVENO-Mail-Policy version " & Settings.ApplicationVersion)

                ' The default host is used only when no AutoDiscoverUrl is configured. The same
                ' value also drives the autodiscover lookup.
                Dim server = "localhost" 'Domainname not Servername
                If Not String.IsNullOrEmpty(Settings.Instance.AutoDiscoverUrl) Then server = Settings.Instance.AutoDiscoverUrl
                Dim url = $"https://{server}/ews/Exchange.asmx"
                Log.Debug("Calculate Autodiscover from Server: {0}", server)
                Dim urlAutoDiscover = String.Empty
                Try

                    urlAutoDiscover = GetAutoDiscoverOutlookInfoNWCred(context.Credentials, server, mailbox)
                    If Not String.IsNullOrEmpty(urlAutoDiscover) Then
                        url = urlAutoDiscover
                        Log.Debug("Use URL from Autodiscover: {0}", url)
                    Else
                        Log.Debug("Autodiscover Url is empty. Use Url calculated from Settings: {0}", url)
                    End If

                Catch ex As Exception
                    Log.Debug("ERROR Autodiscover: {0}", ex.ToString)
                End Try

                Try
                    mbService = New MailboxService
                    Log.Debug("Create Service URL: {0} - User: {1}", url, context.Credentials.UserName)
                    ' The service runs with the context credentials, and every request then acts
                    ' on the target mailbox through the impersonation set below.
                    mbService.Service = New Independentsoft.Exchange.Service(url, context.Credentials)

                    If mbService.Service IsNot Nothing Then
                        ' 60000 ms gives each request a one-minute timeout. KeepAlive is off so
                        ' each request opens its own connection.
                        mbService.Service.Timeout = 60000
                        mbService.Service.KeepAlive = False
                        ' The anchor header and the impersonation identity both name the target
                        ' mailbox, so requests are routed to and performed as that mailbox.
                        mbService.Service.Headers("X-AnchorMailbox") = mailbox
                        mbService.Service.ExchangeImpersonation = New Independentsoft.Exchange.Identity(mailbox)
                        mbService.Mailbox = New Independentsoft.Exchange.Mailbox(mailbox)
                        mbService.SentFolder = New StandardFolderId(StandardFolder.SentItems, mbService.Mailbox)

                        ' The probe runs before RequestServerVersion is set, so it uses whatever
                        ' default the service starts with. The detected value is then stored in
                        ' the shared property and applied to this service.
                        ExchangeVersion = HandleExchangeVersion(mbService.Service)
                        mbService.Service.RequestServerVersion = ExchangeVersion.Value

                        ' If another thread cached a service for the same mailbox in the meantime,
                        ' it is replaced by this one.
                        Services.AddOrUpdate(mailbox, mbService, Function(k, v) mbService)

                        ' Creates the shared timer only the first time. Later calls do nothing.
                        InitEwsPollingTimer()
                    End If
                Catch ex As Exception
                    Log.Debug($"GetMailboxServiceForEws: {ex.Message}")
                    ' Callers treat Nothing as "EWS unavailable". Nothing is cached in that case,
                    ' so the next call tries again.
                    Return Nothing
                End Try

            End If

            Return mbService
        End Function

#Region "BasicSearch"
        ''' <summary>
        ''' Looks in the mailbox's Sent Items for a message whose Internet message id equals the one
        ''' in the context properties, reading pages of 100. It returns the first match, or Nothing
        ''' when every page has been read.
        ''' </summary>
        Private Function SearchByMessageId(service As MailboxService, context As IUpdaterContext) As Independentsoft.Exchange.Item

            Dim propertiesToLook As New List(Of PropertyPath)
            propertiesToLook.Add(MessagePropertyPath.ConversationIndex)
            propertiesToLook.Add(ItemPropertyPath.Subject)
            propertiesToLook.Add(MessagePropertyPath.ConversationTopic)
            propertiesToLook.Add(MessagePropertyPath.SentTime)
            propertiesToLook.Add(MessagePropertyPath.InternetMessageId)
            propertiesToLook.Add(ItemPropertyPath.ItemClass)


            Dim messageId = context.Properties.GetStringProperty("messageid")
            ' The server filters on the exact id. The loop below checks it again, ignoring case,
            ' before accepting an item.
            Dim filter = New IsEqualTo(MessagePropertyPath.InternetMessageId, messageId)

            ' Only Sent Items is searched, because the messages being updated are ones that have
            ' already been sent.
            Dim offset = 0, folder = StandardFolder.SentItems
            Log.Debug("Search Folder {0} by MessageId:{1}", folder, messageId)
            Do
                ' Each page starts at offset from the beginning of the view and holds at most 100
                ' items.
                Dim paging As New IndexedPageView(offset, IndexBasePoint.Beginning, 100)
                Dim items As FindItemResponse = service.Service.FindItem(folder, propertiesToLook, filter, paging)


                For Each item As Independentsoft.Exchange.Item In items.Items
                    If TypeOf item Is Independentsoft.Exchange.Message Then
                        Dim m As Independentsoft.Exchange.Message = DirectCast(item, Independentsoft.Exchange.Message)
                        ' Non-message items are ignored, and so are messages whose id differs
                        ' other than in case.
                        If String.Compare(m.InternetMessageId, messageId, True) = 0 Then
                            'Item found and matched to message! Hurrra!
                            Log.Debug("Found MATCH item. Message-ID:{3}; Subject: {0}; ConversationIndex: {1}; ConversationTopic {2}", item.Subject, m.ConversationIndex, m.ConversationTopic, m.InternetMessageId)
                            Return item
                        Else
                            Log.Debug("Found NOT MATCH item.  Message-ID:{3}; Subject: {0}; ConversationIndex: {1}; ConversationTopic {2}", item.Subject, m.ConversationIndex, m.ConversationTopic, m.InternetMessageId)
                        End If
                    End If
                Next
                'Bail out if no more items
                If items.IndexedPagingOffset >= items.TotalItemsInView Then
                    ' The response's IndexedPagingOffset is where the next page starts. With 230
                    ' matches, pages start at 0, 100 and 200, and the loop stops once the offset
                    ' reaches 230.
                    Exit Do
                Else
                    offset = items.IndexedPagingOffset
                End If
            Loop

            Return Nothing
        End Function

        ''' <summary>
        ''' Fallback search for later attempts. It takes Sent Items messages modified after the
        ''' message time minus five minutes and returns the first whose subject, thread-index and
        ''' thread-topic equal the context values, ignoring case. Property keys other than these
        ''' three are not compared.
        ''' </summary>
        Private Function SearchByProperties(service As MailboxService, context As IUpdaterContext) As Independentsoft.Exchange.Item
            Dim propertiesToLook As New List(Of PropertyPath)
            propertiesToLook.Add(MessagePropertyPath.ConversationIndex)
            propertiesToLook.Add(ItemPropertyPath.Subject)
            propertiesToLook.Add(MessagePropertyPath.ConversationTopic)
            propertiesToLook.Add(MessagePropertyPath.SentTime)
            propertiesToLook.Add(MessagePropertyPath.InternetMessageId)
            propertiesToLook.Add(ItemPropertyPath.ItemClass)


            'Did not use 'LessThan' because we trusted NextCloud's time and not Exchange time.
            Dim lookBackTime = context.MessageTime.ToUniversalTime.AddMinutes(-5)
            ' Example: a MessageTime of 10:00 local time is converted to UTC, and only items
            ' modified after 09:55 UTC are returned.
            Dim filter = New IsGreaterThan(ItemPropertyPath.LastModifiedTime, lookBackTime)


            Dim offset = 0, folder = StandardFolder.SentItems
            Log.Debug("Search Folder {0} by Subject: {1}; Thread-Index: {2}; Thread-Topic:{3}", folder,
                  context.Properties.GetStringProperty("subject"),
                  context.Properties.GetStringProperty("thread-index"),
                  context.Properties.GetStringProperty("thread-topic"))
            Do
                Dim paging As New IndexedPageView(offset, IndexBasePoint.Beginning, 100)
                Dim items As FindItemResponse = service.Service.FindItem(folder, propertiesToLook, filter, paging)
                For Each item As Independentsoft.Exchange.Item In items.Items
                    If TypeOf item Is Independentsoft.Exchange.Message Then
                        Dim m As Independentsoft.Exchange.Message = DirectCast(item, Independentsoft.Exchange.Message)
                        ' match reports whether the inner loop ran through every property key. A
                        ' mismatch leaves the loop with match still False.
                        Dim match = False
                        ' With no property keys the loop body never runs and match stays False, so
                        ' no item can be returned.
                        For Each props As String In context.Properties.Keys
                            ' match is reset for each key and only set again after that key
                            ' passes, so the final value depends on whether the loop was left
                            ' early.
                            match = False
                            Select Case props.ToLower()
                                Case "subject"
                                    If String.Compare(item.Subject, context.Properties.GetStringProperty(props), True) <> 0 Then
                                        Exit For
                                    End If
                                Case "thread-index"
                                    If String.Compare(m.ConversationIndex, context.Properties.GetStringProperty(props), True) <> 0 Then
                                        Exit For
                                    End If
                                Case "thread-topic"
                                    If String.Compare(m.ConversationTopic, context.Properties.GetStringProperty(props), True) <> 0 Then
                                        Exit For
                                    End If
                                Case Else

                            End Select
                            ' Keys that are not compared (Case Else) also reach this line and
                            ' count as passing.
                            match = True
                        Next

                        ' Example: with subject "Q3" and thread-topic "Q3" in the context, an item
                        ' with subject "q3" and topic "Q3" matches, while one with topic "Q4"
                        ' leaves the loop at that key and is logged as not matching.
                        If (match) Then
                            'Item found and matched to message! Hurrra!
                            Log.Debug("Found MATCH item. Message-ID:{3}; Subject: {0}; ConversationIndex: {1}; ConversationTopic {2}", item.Subject, m.ConversationIndex, m.ConversationTopic, m.InternetMessageId)
                            Return item
                        Else
                            Log.Debug("Found NOT MATCH item.  Message-ID:{3}; Subject: {0}; ConversationIndex: {1}; ConversationTopic {2}", item.Subject, m.ConversationIndex, m.ConversationTopic, m.InternetMessageId)
                        End If
                    End If
                Next
                'Bail out if no more items
                If items.IndexedPagingOffset >= items.TotalItemsInView Then
                    Exit Do
                Else
                    offset = items.IndexedPagingOffset
                End If
            Loop

            Return Nothing
        End Function
#End Region
        ''' <summary>
        ''' Applies the zip package at context.UpdaterPath to the found item. It writes header
        ''' properties and bodies in one UpdateItem call, then adds inline attachments from the
        ''' attachments folder, skipping those whose md5 was already seen. Exceptions propagate to
        ''' UpdateMessage.
        ''' </summary>
        Private Sub UpdateItem(itemToUpdate As Independentsoft.Exchange.Item, service As MailboxService, context As IUpdaterContext)
            Dim updated As Boolean = False
            Dim enc As System.Text.Encoding = System.Text.Encoding.UTF8
            Log.Debug("Found mail. Subject:{0}", itemToUpdate.Subject)

            Dim propertiesToUpdate As New List(Of Independentsoft.Exchange.Property)
            Dim propertiesToUpdateBackup As New List(Of Independentsoft.Exchange.Property)

            ' The whole file is read into memory first, so the zip reader works on a stream that
            ' the Using blocks own.
            Using file = New IO.MemoryStream(IO.File.ReadAllBytes(context.UpdaterPath))
                Using zip = New ICSharpCode.SharpZipLib.Zip.ZipFile(file)
                    ' headers.eml holds one header per line in "Name:Value" form. It is optional.
                    Dim ze = zip.GetEntry("headers.eml")
                    If ze IsNot Nothing Then
                        Log.Debug("Adding headers")

                        ' Each line is split at its first colon, and the value keeps anything
                        ' after it, including a leading space. For example, "X-Tag: abc" gives
                        ' name "X-Tag" and value " abc". A line without a colon makes Substring
                        ' throw, and the whole update fails.
                        For Each header As Independentsoft.Exchange.InternetMessageHeader In zip.ReadAllLines(ze).Select(Function(f) New Independentsoft.Exchange.InternetMessageHeader(f.Substring(0, f.IndexOf(":")), f.Substring(f.IndexOf(":") + 1)))
                            Dim lowerHeaderName = header.Name.ToLower()
                            ' Header names are matched without regard to case, but the importance
                            ' values below are matched exactly.
                            Select Case lowerHeaderName
                                Case "importance"
                                    Dim v = header.Value
                                    ' Only the upper-case values LOW, NORMAL and HIGH set
                                    ' importance. Any other value is ignored without a message.
                                    Select Case v
                                        Case "LOW"
                                            propertiesToUpdate.Add(New Independentsoft.Exchange.Property(ItemPropertyPath.Importance, Independentsoft.Exchange.Importance.Low.ToString()))
                                            propertiesToUpdateBackup.Add(New Independentsoft.Exchange.Property(ItemPropertyPath.Importance, Independentsoft.Exchange.Importance.Low.ToString()))
                                        Case "NORMAL"
                                            propertiesToUpdate.Add(New Independentsoft.Exchange.Property(ItemPropertyPath.Importance, Independentsoft.Exchange.Importance.Normal.ToString()))
                                            propertiesToUpdateBackup.Add(New Independentsoft.Exchange.Property(ItemPropertyPath.Importance, Independentsoft.Exchange.Importance.Normal.ToString()))
                                        Case "HIGH"
                                            propertiesToUpdate.Add(New Independentsoft.Exchange.Property(ItemPropertyPath.Importance, Independentsoft.Exchange.Importance.High.ToString()))
                                            propertiesToUpdateBackup.Add(New Independentsoft.Exchange.Property(ItemPropertyPath.Importance, Independentsoft.Exchange.Importance.High.ToString()))
                                    End Select

                                ' Every other header is written as a named property in the
                                ' internet-headers property set, under the header's own name.
                                Case Else
                                    'Sample: PR_ProofOfDelivery-Requested
                                    Dim pidProp As New Independentsoft.Exchange.PropertyName(header.Name, StandardPropertySet.InternetHeaders)
                                    propertiesToUpdate.Add(New Independentsoft.Exchange.Property(pidProp, header.Value))
                                    propertiesToUpdateBackup.Add(New Independentsoft.Exchange.Property(pidProp, header.Value))
                            End Select
                        Next
                    End If

                    ' The text body is added to both lists: as plain body text in the first, and
                    ' as a Body object of type Text in the second.
                    ze = zip.GetEntry("body.txt")
                    If ze IsNot Nothing Then
                        Log.Debug("Adding txt body")
                        ' The two lists describe the same changes in different ways. The second
                        ' list, with Body objects, is sent first, and this list is used only if
                        ' that call throws.
                        propertiesToUpdate.Add(New Independentsoft.Exchange.Property(ItemPropertyPath.BodyPlainText, zip.ReadAllText(ze, enc)))
                        propertiesToUpdateBackup.Add(New Independentsoft.Exchange.Property(ItemPropertyPath.Body, New Independentsoft.Exchange.Body(zip.ReadAllText(ze, enc), Independentsoft.Exchange.BodyType.Text)))

                    End If


                    ze = zip.GetEntry("body.html")
                    If ze IsNot Nothing Then
                        Log.Debug("Adding html body")
                        ' The HTML body is raw bytes in the first list and UTF-8 decoded text in
                        ' the second. If both body files exist, each list gets two body
                        ' properties.
                        propertiesToUpdate.Add(New Independentsoft.Exchange.Property(ItemPropertyPath.BodyHtmlText, zip.ReadAllBytes(ze)))
                        propertiesToUpdateBackup.Add(New Independentsoft.Exchange.Property(ItemPropertyPath.Body, New Independentsoft.Exchange.Body(enc.GetString(zip.ReadAllBytes(ze)), Independentsoft.Exchange.BodyType.Html)))
                    End If


                    ze = zip.GetEntry("body.rtf")
                    If ze IsNot Nothing Then
                        Log.Debug("Adding rtf body")
                        propertiesToUpdate.Add(New Independentsoft.Exchange.Property(MessagePropertyPath.BodyRtf, zip.ReadAllBytes(ze)))
                        propertiesToUpdateBackup.Add(New Independentsoft.Exchange.Property(MessagePropertyPath.BodyRtf, zip.ReadAllBytes(ze)))
                    End If

                    ' The check uses the first list, but the two lists are always filled together,
                    ' so they have the same count.
                    If propertiesToUpdate.Count > 0 Then
                        Try
                            ' If the retry with the other list throws as well, that exception
                            ' leaves UpdateItem and makes UpdateMessage return False.
                            service.Service.UpdateItem(itemToUpdate.ItemId, propertiesToUpdateBackup)
                        Catch ex As Exception
                            Log.Error("Failed update properties. {0}", LogManager.FormatExceptionString(ex))
                            'We will try old way without HTML and special property just in case
                            service.Service.UpdateItem(itemToUpdate.ItemId, propertiesToUpdate)
                        End Try

                    End If

                    ' Each attachment comes as a pair of entries: the file itself and a metadata
                    ' file named after it with ".info" appended.
                    Dim attachFiles = zip.FindFilesInDirectory("attachments")
                    If attachFiles.Count > 0 Then
                        Log.Debug("Mail has attachments to update")
                        Dim attachemntsOnServer As New Dictionary(Of String, String)
                        For Each entry In attachFiles
                            ' Only the .info entries drive the loop. The content entry is looked
                            ' up from the .info name.
                            If System.IO.Path.GetExtension(entry.Name) = ".info" Then
                                Log.Debug("Checking file: {0}", entry.Name)
                                Try
                                    Dim fileDataDictionary = New Dictionary(Of String, String)
                                    For Each data As String In zip.ReadAllLines(entry)
                                        If Not String.IsNullOrEmpty(data) Then
                                            ' Metadata lines are "key:value", split at the first
                                            ' colon. A repeated key throws on Add, and a non-empty
                                            ' line without a colon throws in Substring. Both are
                                            ' rethrown below.
                                            fileDataDictionary.Add(data.Substring(0, data.IndexOf(":")), data.Substring(data.IndexOf(":") + 1))
                                        End If
                                    Next
                                    ' Make sure to add each attachment only once
                                    If fileDataDictionary.ContainsKey("md5") Then
                                        ' Attachments are kept only once per md5 within this
                                        ' package. A second .info entry with the same md5 is
                                        ' skipped, while entries without an md5 are always added.
                                        If Not String.IsNullOrEmpty(fileDataDictionary("md5")) Then
                                            If attachemntsOnServer.ContainsKey(fileDataDictionary("md5")) Then
                                                Continue For
                                            Else
                                                attachemntsOnServer.Add(fileDataDictionary("md5"), "") ' Strings are nothing so dummy content
                                            End If
                                        End If
                                    End If
                                    ' For example, "attachments/logo.png.info" becomes "logo.png",
                                    ' so the content is read from "attachments/logo.png".
                                    Dim fileEntry = zip.GetEntry("attachments/" & System.IO.Path.GetFileNameWithoutExtension(entry.Name))
                                    ' The filename key is required, and its extension chooses the
                                    ' MIME type. A missing key throws KeyNotFoundException.
                                    Dim item As New Independentsoft.Exchange.FileAttachment(zip.ReadAllBytes(fileEntry), fileDataDictionary("filename"), MimeTable.GetMimeTagByExtension(System.IO.Path.GetExtension(fileDataDictionary("filename"))))
                                    item.ContentId = fileDataDictionary("cid")
                                    ' Every attachment is added as inline under its cid, which is
                                    ' also a required key, so it can be referenced from the HTML
                                    ' body.
                                    item.IsInline = True
                                    ' Each attachment is a separate server call made after the
                                    ' property update. If one fails, the attachments added before
                                    ' it stay on the item.
                                    Dim attachment = service.Service.CreateAttachment(item, itemToUpdate.ItemId)
                                    Log.Debug("Attachment added succesfully")
                                Catch ex As Exception
                                    Log.Error("Failed to check attachment: {0}", LogManager.FormatExceptionString(ex))
                                    Throw
                                End Try
                            End If
                        Next
                    End If

                    updated = True
                End Using
            End Using
            context.LastError = String.Empty
            Log.Debug("Message updated succesfully")
        End Sub
#End Region

        ''' <summary>
        ''' Shared timer, created once per process by InitEwsPollingTimer. Its handler is bound to
        ''' the instance that created it, so that instance's worker does all the polling.
        ''' </summary>
        Private Shared EwsPollingTimer As System.Timers.Timer
        ''' <summary>
        ''' Per-instance worker that pings cached services in the background. The IsBusy check in
        ''' the timer handler keeps two runs from overlapping.
        ''' </summary>
        Dim WithEvents EwsPollingWorker As New System.ComponentModel.BackgroundWorker With {.WorkerSupportsCancellation = True}

        ''' <summary>
        ''' Pings the first cached service by reading its Sent Items folder. On success it returns
        ''' at once, so only one mailbox is pinged per run. On failure it removes that entry and
        ''' tries the next one, stopping after five failures or when the cache is empty.
        ''' </summary>
        Private Sub EwsPollingWorker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles EwsPollingWorker.DoWork
            Dim i As Integer = 0
            ' The failure counter limits one run to five removals, whatever the size of the cache.
            While (i < 5 AndAlso Services.Any)
                ' The first entry of a ConcurrentDictionary is not a fixed one, so which mailbox
                ' gets pinged may vary between runs.
                Dim service = Services.FirstOrDefault
                If service.Value IsNot Nothing Then
                    Dim mailbox = service.Key
                    Dim mbService = service.Value
                    Dim removeService As Boolean

                    Try
                        ' A cheap read against the impersonated mailbox is enough to keep the
                        ' session in use.
                        mbService.Service.GetFolder(mbService.SentFolder)
                        Log.Debug($"EwsPollingWorker: Polling mailbox {mailbox} successful.")
                        ' A successful ping ends the whole run. The other cached mailboxes are not
                        ' pinged in this run.
                        Return
                    Catch ex As Exception
                        i += 1
                        ' A failed mailbox is removed from the cache, so the next update for it
                        ' rebuilds the service.
                        removeService = True
                        Log.Error(ex, $"EwsPollingWorker {ex.GetType().Name} (error {i} / 5; {Services.Count} service items left): Failed to access mailbox {mailbox}")
                    End Try

                    If removeService Then
                        Dim tmp As MailboxService = Nothing
                        Services.TryRemove(mailbox, tmp)
                    End If

                End If
            End While
        End Sub

        ''' <summary>
        ''' Runs when the worker finishes. An exception that escaped DoWork arrives in e.Error and
        ''' is only logged, so the next timer tick can start a new run.
        ''' </summary>
        Private Sub EwsPollingWorker_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles EwsPollingWorker.RunWorkerCompleted
            If e.Error IsNot Nothing Then
                Log.Error(e.Error, $"EwsPollingWorker stopped with errors.")
            End If

        End Sub

        ''' <summary>
        ''' Initializes timer to ping EWS to avoid autologoff.
        ''' </summary>
        Private Sub InitEwsPollingTimer()
            Try

                ' The Nothing check makes the timer a single shared instance. It is not fully
                ' thread-safe, because two first calls at the same time could both create one.
                If EwsPollingTimer Is Nothing Then
                    ' Fires every 60000 ms (one minute) and repeats until the process ends,
                    ' because it is never stopped.
                    EwsPollingTimer = New System.Timers.Timer(TimeSpan.FromMinutes(1).TotalMilliseconds)
                    AddHandler EwsPollingTimer.Elapsed, AddressOf EwsPollingTimerHandler
                    EwsPollingTimer.Start()
                    Log.Debug("InitEwsPollingTimer: Timer started")
                End If
            Catch ex As Exception
                Log.Error(ex, $"Failed to init EwsPollingTimer.")
            End Try
        End Sub

        ''' <summary>
        ''' Starts a new worker to ping EWS to avoid autologoff.
        ''' </summary>
        Private Sub EwsPollingTimerHandler(sender As Object, e As System.Timers.ElapsedEventArgs)
            Try
                ' A tick that comes while the previous run is still busy is skipped. Without this
                ' check RunWorkerAsync would throw.
                If Not EwsPollingWorker.IsBusy Then

                    EwsPollingWorker.RunWorkerAsync()
                End If
            Catch ex As Exception
                Log.Error(ex, $"Failed to run EwsPollingWorker.")
            End Try
        End Sub

#Region "SHARED"
#Region "OWAClient"
        ''' <summary>
        ''' Makes a value usable inside a quoted filter literal in a URL query. Single quotes are
        ''' doubled and everything else is URL-encoded. For example, "O'Brien test" becomes
        ''' "O''Brien+test".
        ''' </summary>
        Public Shared Function PrepareFilterString(value As String) As String
            ' The quotes are first swapped for a placeholder built from a new GUID, so the doubled
            ' quotes are not percent-encoded and the placeholder is unlikely to appear in the
            ' input.
            Dim tempReplacement = GUID.NewGuid.ToByteArray().ToHex()
            value = value.Replace("'", tempReplacement)
            ' Encodes first and then puts back two single quotes where each placeholder stands.
            Return HttpUtility.UrlEncode(value).Replace(tempReplacement, "''")
        End Function

#End Region

        '''' <summary>
        '''' Build sample updater context
        '''' </summary>
        '''' <param name="originalContext">

        Private Function BuildSampleContext(originalContext As IUpdaterContext) As IUpdaterContext
            ' result is the same object as originalContext, so the caller's context gets the
            ' sample mailbox and MessageId as well.
            Dim result = originalContext
            result.Mailbox = "john.doe@customer.example"
            result.Properties("MessageId") = "<sample-message-id-0001@mail.customer.example>"
            Return result
        End Function
#End Region


#Region "O365"
        ''' <summary>
        ''' Returns a Graph access token from the instance cache. A new one is fetched under the
        ''' async lock when there is none yet or when it expires within five minutes.
        ''' </summary>
        Private Async Function GetOrUpdateTokenFromMemory(context As IUpdaterContext, cancellationToken As CancellationToken) As Task(Of String)
            Dim result = _customerToken
            ' Example: a token expiring at 12:04 UTC is renewed at 12:00 UTC, because it is
            ' earlier than 12:05.
            If result Is Nothing OrElse result.ExpiresOn.UtcDateTime < DateTime.UtcNow.AddMinutes(5) Then
                ' The lock makes token fetches run one at a time. The expiry is not checked again
                ' inside the lock, so a caller that waited still fetches its own token.
                Using token = Await _customerTokenLock.LockAsync()
                    result = Await MsGraphApi.GetAccessToken(cancellationToken)
                    _customerToken = result
                End Using
            End If

            Return result.AccessToken
        End Function

        ''' <summary>
        ''' Cached token. It is per instance, so each updater instance fetches and renews its own.
        ''' </summary>
        Dim _customerToken As AuthenticationResult = Nothing
        ''' <summary>
        ''' Async-compatible lock that guards token renewal.
        ''' </summary>
        Dim _customerTokenLock As New AsyncLock

        ''' <summary>
        ''' Updates the message through Graph. It finds the message in the mailbox's Sent Items by
        ''' Internet message id, patches the HTML body (or the text body if there is no HTML) and
        ''' adds inline attachments from the same package. It returns False when cloud settings are
        ''' missing, the search fails, nothing is found or any step throws.
        ''' </summary>
        Private Async Function TryUpdateMessageInO365(context As IUpdaterContext) As Task(Of Boolean)
            Dim result As Boolean = False

            ' Each of the three cloud settings is required. The first empty one returns False
            ' before any token is requested.
            If String.IsNullOrEmpty(Settings.Instance.CloudTenantId) Then
                Return False
            ElseIf String.IsNullOrEmpty(Settings.Instance.CloudClientId) Then
                Return False
            ElseIf String.IsNullOrEmpty(Settings.Instance.CloudClientSecret) Then
                Return False
            End If

            Dim cancellationToken As CancellationToken = CancellationToken.None
            Try

                ' The token is taken for this call only and passed to the Graph client's auth
                ' provider below.
                Dim token = Await GetOrUpdateTokenFromMemory(context, CancellationToken.None)

                Dim mbClient As New GraphServiceClient(New MsGraphApi.MsGraphAuthProvider(token))
                Dim mailToUpdate As Microsoft.Graph.Message = Nothing
                Dim mailbox = context.Mailbox

                Try
                    ' A search error returns False without recording an attempt, unlike the
                    ' not-found case below.
                    mailToUpdate = Await SearchMessage(mbClient, context.Mailbox, context.Properties.GetStringProperty("MessageId"), cancellationToken)

                Catch ex As Exception
                    Log.Error(ex, $"Failed to search message. Attempt {context.Attempts.Count}")

                    Return False
                End Try

                If mailToUpdate Is Nothing Then
                    Log.Debug($"Item not found. Attempt {context.Attempts.Count}")
                    ' The not-found result is recorded against the current UTC time, which adds to
                    ' the attempt count for later calls.
                    context.Attempts.Add(DateTime.UtcNow, "not found")

                    Return False
                End If

                ' The package is read the same way as in the EWS path: the whole file in memory,
                ' then zip entries by name.
                Using file = New IO.MemoryStream(IO.File.ReadAllBytes(context.UpdaterPath))
                    Using zip = New ICSharpCode.SharpZipLib.Zip.ZipFile(file)
#Region "Update body"
                        Dim updatedBody As Boolean = False
                        ' The HTML body takes precedence. The text body is sent only when there is
                        ' no body.html entry.
                        Dim ze As ICSharpCode.SharpZipLib.Zip.ZipEntry = zip.GetEntry("body.html")

                        If ze IsNot Nothing Then
                            Log.Debug("Adding html body")
                            Dim txt = zip.ReadAllText(ze, System.Text.Encoding.UTF8)
                            mailToUpdate.Body = New ItemBody() With {
                                    .ContentType = Microsoft.Graph.BodyType.Html,
                                    .Content = txt
                                }
                            Dim msg = Await mbClient.Users.Item(mailbox).Messages.Item(mailToUpdate.Id).Request().UpdateAsync(mailToUpdate, cancellationToken)
                            Log.Debug("Html body updated")
                            updatedBody = True
                        End If

                        ' The message object holds only Id and the new Body, so the PATCH sends
                        ' only the body.
                        If Not updatedBody Then
                            ze = zip.GetEntry("body.txt")
                            If ze IsNot Nothing Then
                                Log.Debug("Adding txt body")
                                Dim txt = zip.ReadAllText(ze, System.Text.Encoding.UTF8)
                                mailToUpdate.Body = New ItemBody() With {
                                    .ContentType = Microsoft.Graph.BodyType.Text,
                                    .Content = txt
                                }
                                Dim msg = Await mbClient.Users.Item(mailbox).Messages.Item(mailToUpdate.Id).Request().UpdateAsync(mailToUpdate, cancellationToken)
                                Log.Debug("Txt body updated")
                            End If
                        End If
#End Region
#Region "Update attachments"
                        ' Uses the same .info pairing and md5 skip as the EWS path, with each
                        ' attachment added inline through its own Graph request.
                        Dim attachFiles = zip.FindFilesInDirectory("attachments")
                        If attachFiles.Count > 0 Then
                            Log.Debug("Mail has attachments to update")
                            Dim notAddedFiles As New Dictionary(Of String, String)

                            For Each entry In attachFiles
                                ' Content entries are skipped here and reached through their .info
                                ' entry.
                                If System.IO.Path.GetExtension(entry.Name) <> ".info" Then
                                    Continue For
                                End If

                                Log.Debug("Checking file: {0}", entry.Name)
                                Try
                                    ' Update attachment.
                                    Dim fileDataDictionary = New Dictionary(Of String, String)
                                    For Each data As String In zip.ReadAllLines(entry)
                                        If Not String.IsNullOrEmpty(data) Then
                                            ' Split at the first colon, as in the EWS path. A
                                            ' repeated key or a line without a colon throws and
                                            ' ends the update.
                                            fileDataDictionary.Add(data.Substring(0, data.IndexOf(":")), data.Substring(data.IndexOf(":") + 1))
                                        End If
                                    Next
                                    ' Make sure to add each attachment only once
                                    If fileDataDictionary.ContainsKey("md5") Then
                                        If Not String.IsNullOrEmpty(fileDataDictionary("md5")) Then
                                            If notAddedFiles.ContainsKey(fileDataDictionary("md5")) Then
                                                Continue For
                                            Else
                                                notAddedFiles.Add(fileDataDictionary("md5"), "")
                                            End If
                                        End If
                                    End If
                                    ' Example: "attachments/chart.png.info" reads its bytes from
                                    ' "attachments/chart.png".
                                    Dim fileEntry = zip.GetEntry("attachments/" & System.IO.Path.GetFileNameWithoutExtension(entry.Name))

                                    Dim attachment As New Microsoft.Graph.FileAttachment
                                    attachment.Name = fileDataDictionary("filename")
                                    ' The MIME type is looked up from the whole filename here, not
                                    ' from its extension alone.
                                    attachment.ContentType = MimeTable.GetMimeTagByExtension(fileDataDictionary("filename"))
                                    attachment.ContentBytes = zip.ReadAllBytes(fileEntry)
                                    attachment.ContentId = fileDataDictionary("cid")
                                    attachment.IsInline = True
                                    ' Each attachment is a separate request after the body update.
                                    ' If one fails, the rethrow below reaches the outer Catch and
                                    ' the result is False, with earlier changes already saved.
                                    Dim a = Await mbClient.Users.Item(mailbox).Messages.Item(mailToUpdate.Id).Attachments.Request.AddAsync(attachment, cancellationToken)

                                    Log.Debug("Attachment added succesfully")
                                Catch ex As Exception
                                    Log.Error("Failed to check attachment: {0}", LogManager.FormatExceptionString(ex))
                                    Throw
                                End Try

                            Next

                        End If
#End Region
                        result = True
                    End Using
                End Using

            Catch ex As Exception
                ' Every failure after the token step, including a rethrown attachment error, turns
                ' into False here.
                Log.Error(ex, "Failed to update by 0365")
                Return False
            End Try
            Return result
        End Function

        ''' <summary>
        ''' Queries the mailbox's Sent Items for messages whose internetMessageId equals the given
        ''' id. The value is made safe for the filter by PrepareFilterString. Only the first hit
        ''' counts.
        ''' </summary>
        Private Async Function SearchMessage(client As GraphServiceClient, mailbox As String, messageId As String, cancellationToken As CancellationToken) As Task(Of Microsoft.Graph.Message)
            ' Example: id "<a'b@host>" is sent as internetMessageId eq '%3ca''b%40host%3e'.
            Dim resultsByMsgId = Await client.Users.Item(mailbox).MailFolders.SentItems.Messages.Request().Filter($"internetMessageId eq '{PrepareFilterString(messageId)}'").GetAsync(cancellationToken)
            Dim foundMessage = resultsByMsgId.FirstOrDefault
            If foundMessage IsNot Nothing Then
                ' A new message carrying only the Id is returned, so later updates built on it
                ' send only the fields the caller sets.
                Dim updateMessage As New Microsoft.Graph.Message
                updateMessage.Id = foundMessage.Id
                Return updateMessage
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Finds Sent Items messages whose subject equals the context subject and returns the one
        ''' with the latest SentDateTime, or Nothing when none match.
        ''' </summary>
        Private Async Function SearchMessageByDescriptor(client As GraphServiceClient, mailbox As String, context As IUpdaterContext, cancellationToken As CancellationToken) As Task(Of Microsoft.Graph.Message)
            ' The subject is made safe for the filter the same way as the message id.
            Dim filter = $"subject eq '{PrepareFilterString(context.Properties.GetStringProperty("subject"))}'"

            ' Only Id, SentDateTime and ToRecipients are requested, so the returned messages carry
            ' no body.
            Dim resultsByMsgId = Await client.Users.Item(mailbox).MailFolders.SentItems.Messages.Request() _
            .Select(Function(f) New With {
                f.Id,
                f.SentDateTime,
                f.ToRecipients
            }).Filter(filter).GetAsync(cancellationToken)

            Dim foundMessages = resultsByMsgId.ToList

            ' When two messages share a subject, the one sent most recently wins.
            Return foundMessages.OrderByDescending(Function(f) f.SentDateTime).FirstOrDefault
        End Function

#End Region

    End Class

End Namespace
