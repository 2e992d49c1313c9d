' Binds to an Active Directory domain through System.DirectoryServices and turns directory objects
' into User records. The constructor calls Init, which picks a domain controller. The controller
' is either passed in, remembered from an earlier call, chosen by a keyword, or found through DNS.
' Init then reads the naming contexts from RootDSE and keeps a root entry for the domain and an
' entry for the configuration partition. Lookups and listings build LDAP filters, escaping caller
' text with EscapeLdapFilterValue where they take it, search under GetDirectoryObject or an
' alternate path from Module1, and map each hit through FetchTheUser. Init has to complete before
' any lookup, because every search starts from _rootADEntry, configurationADEntry or an alternate
' path.
Imports System.DirectoryServices
Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.Net
Imports System.Net.Sockets
Imports System.DirectoryServices.ActiveDirectory

Public Class ewsADController
    Private _adController As String
    Private _domainName As String
    Private _userName As String
    Private _password As String
    Private _exchangeServer As String
    Private _homeMDB As Specialized.StringCollection

    ''' <summary>
    ''' Entry bound to the domain naming context that Init builds from the domain name.
    ''' GetDirectoryObject hands this one object to every search that has no alternate path, so
    ''' those searches fail until Init has assigned it.
    ''' </summary>
    Dim _rootADEntry As DirectoryEntry
    ''' <summary>
    ''' Bound by Init to the configuration naming context on the same controller as the root.
    ''' GetExchangeServerVersionbyServername and GetAllExchangeServers use it as their search root.
    ''' </summary>
    Public configurationADEntry As DirectoryEntry


    ''' <summary>
    ''' Naming contexts read from a RootDSE, either by Init's discovery or by CheckAdController.
    ''' Each successful read overwrites both, so they reflect the last controller that answered.
    ''' </summary>
    Private _domainConfigurationPath As String
    Private _domainRootPath As String

    ''' <summary>
    ''' GetSameUserCount and LastUserEMail form the repeat guard of GetUserByEmailAddressInROOT.
    ''' LastUserEMail holds the address of the previous call, and GetSameUserCount holds how many
    ''' calls in a row have repeated it.
    ''' </summary>
    Public Property GetSameUserCount As Integer
    Public Property LastUserEMail As String
    ''' <summary>
    ''' When True, FetchTheUser clears and refills delegateBL from msExchDelegateListBL. When False,
    ''' delegateBL is not touched.
    ''' </summary>
    Public Property ReadDelegateBL As Boolean

    ''' <summary>
    ''' Creates a new instance of <see cref="ewsADController"/> and tries to establish a connection 
    ''' to the Global Catalog in Active Directory.
    ''' </summary>
    ''' <param name="domainName">The domain of which this instance of <see cref="ewsADController"/> 
    ''' should query data.</param>
    ''' <param name="userName">The username to utilize to query AD information. User does not need 
    ''' admin rights in AD, domain user rights are suffice.</param>
    ''' <param name="password">The password according to the username given in <paramref name="userName"/>.</param>
    ''' <param name="exchangeServer">The Exchange server (Mailbox server) to which the reports 
    ''' of this <see cref="ewsADController"/> should relate to.</param>
    ''' <param name="adController">The name of the Active Directory controller that should be used.</param>    
    ''' <exception cref="System.Exception">Raised if the connection to the Active Directory cannot be established.</exception>
    Public Sub New(ByVal domainName As String, ByVal userName As String, ByVal password As String, ByVal exchangeServer As String, Optional adController As String = "")
        ' Init runs up to four times. After each COMException the count drops to 2, 1, 0 and -1,
        ' with a one-second pause between tries, and only the fourth failure, at -1, is rethrown.
        ' Any other exception type leaves the constructor at once, including the plain Exception
        ' that Init wraps its final bind errors in.
        Dim tryCount As Integer = 3


        Do
            Try
                Init(domainName, userName, password, exchangeServer, adController)


            Catch ex As System.Runtime.InteropServices.COMException
                tryCount -= 1
                If tryCount < 0 Then Throw
                System.Threading.Thread.Sleep(1000)
                Continue Do
            End Try
            ' Reached only when Init returned without an exception, which ends the retry loop.
            Exit Do
        Loop
    End Sub

    ''' <summary>
    ''' Returns the lower-cased name of a controller for dNSDomainName, preferring one in
    ''' computerSite, or an empty string. These cases all yield "": an empty domain name, a domain
    ''' that cannot be opened, and no controller in the site when forceSiteDC is True or no UserName
    ''' is given. With a UserName the domain is opened under those credentials, otherwise under the
    ''' identity the process runs as. Init calls this with an empty site and forceSiteDC True for
    ''' the localdomain and myexchange keywords.
    ''' </summary>
    Public Function GetDomainController(ByVal dNSDomainName As String, ByVal computerSite As String, ByVal forceSiteDC As Boolean, ByVal UserName As String, ByVal Password As String) As String
        Dim result As String = String.Empty
        Dim Domain As Domain
        If dNSDomainName.Length = 0 Then
            Return String.Empty
        End If
        ' An empty site means the site of the computer running this code. If that cannot be
        ' determined, the site stays empty and the controller search below proceeds with it.
        If computerSite.Length = 0 Then
            Try
                Dim currentSite As ActiveDirectorySite = ActiveDirectorySite.GetComputerSite()
                computerSite = currentSite.Name
            Catch excpt As Exception
                computerSite = String.Empty
            End Try
        End If
        Try
            If Not String.IsNullOrEmpty(UserName) Then
                Domain = System.DirectoryServices.ActiveDirectory.Domain.GetDomain(New DirectoryContext(DirectoryContextType.Domain, dNSDomainName, UserName, Password))
            Else
                Domain = System.DirectoryServices.ActiveDirectory.Domain.GetDomain(New DirectoryContext(DirectoryContextType.Domain, dNSDomainName))
            End If
        Catch excpt As Exception
            Return String.Empty
        End Try
        Try
            ' FindDomainController throws when it finds no controller for the site. That case is
            ' mapped to an empty result so the fallback below can run.
            result = Domain.FindDomainController(computerSite).Name.ToLower()
        Catch excpt As Exception
            result = String.Empty
        End Try
        ' The fallback to the first controller of the whole domain runs only when three things
        ' hold: the site search came back empty, the caller did not insist on a site controller,
        ' and a UserName was given. The GetDomain call inside GetFirstDomainController is not
        ' inside a Try, so its exception reaches the caller of this method.
        If result.Length = 0 And forceSiteDC = False Then
            If Not String.IsNullOrEmpty(UserName) Then
                result = GetFirstDomainController(dNSDomainName, UserName, Password)
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Opens the domain named by DomainDN, which receives the DNS name passed by
    ''' GetDomainController. Returns the lower-cased name of the first entry in its
    ''' DomainControllers collection, or "" when the collection is empty or reading the name fails.
    ''' </summary>
    Private Function GetFirstDomainController(ByVal DomainDN As String, ByVal DomainAndUsername As String, ByVal Password As String) As String
        Dim DomainControllers As DomainControllerCollection        
        Dim result As String = String.Empty

        Dim Domain As Domain
        If Not String.IsNullOrEmpty(DomainAndUsername) Then
            Domain = System.DirectoryServices.ActiveDirectory.Domain.GetDomain(New DirectoryContext(DirectoryContextType.Domain, DomainDN, DomainAndUsername, Password))
        Else
            Domain = System.DirectoryServices.ActiveDirectory.Domain.GetDomain(New DirectoryContext(DirectoryContextType.Domain, DomainDN))
        End If

        DomainControllers = Domain.DomainControllers
        If Not DomainControllers Is Nothing AndAlso DomainControllers.Count > 0 Then
            Try
                result = DomainControllers.Item(0).Name.ToLower
            Catch ex As Exception
                result = String.Empty
            End Try
        End If
        Return result
    End Function

    ''' <summary>
    ''' Establishes a connection to the given Active Directory controller. 
    ''' Note that only one try is taken if this function is used since we assume 
    ''' that if something is passed it is the right thing.
    ''' </summary>
    ''' <param name="domainName">Case-sensitive domain for which the AD connection is established.
    ''' </param>
    ''' <param name="userName">Case-sensitive name of the user that is used to establish the 
    ''' connection. This needs not be an administrator but at least an authenticated user is 
    ''' needed.</param>
    ''' <param name="password">The case-sensitive password that belongs to the username given 
    ''' in <paramref name="userName"/>.</param>
    ''' <param name="exchangeServer">The Exchange Server (Mailbox role) that containes the mailboxes 
    ''' that are being processed.</param>    
    ''' <param name="adController">Name of the Active Directory controller that should be used.
    ''' </param>
    ''' <exception cref="System.Exception">Raised if the connection to the 
    ''' Active Directory cannot be established.</exception>
    Private Sub Init(ByVal domainName As String, ByVal userName As String, ByVal password As String, ByVal exchangeServer As String, Optional adController As String = "")
        ' The arguments are stored before anything is contacted, so even a failed Init leaves the
        ' domain, credentials and Exchange server set on the instance.
        _domainName = domainName
        _userName = userName
        _password = password
        _exchangeServer = exchangeServer

        ' After this step _userName holds a backslash, for example "jdoe" on "corp.example.com"
        ' becomes "corp.example.com\jdoe", unless it is a distinguished name, which binds as it is.
        ' GetUserByDistinguishedName branches on that backslash.
        If Not _userName.IndexOf("\") > -1 AndAlso Not _userName.Contains("=") Then
            _userName = _domainName & "\" & _userName
        End If

        ' Turns the DNS domain name into the distinguished name of the domain object:
        ' "corp.example.com" gives "DC=corp,DC=example,DC=com". This built path is what
        ' _rootADEntry binds to, not the defaultNamingContext read from RootDSE.
        Dim domain As String = _domainName
        Dim dcs As String() = domain.Split(New Char() {"."c})
        Dim i As Integer
        For i = 0 To dcs.Length - 1
            dcs(i) = "DC=" + dcs(i)
        Next
        Dim domainPath As String = String.Join(",", dcs)

        ' Controller discovery runs only when the caller names no controller. A named controller
        ' skips straight to the final bind below and gets that single attempt.
        If (String.IsNullOrEmpty(adController)) Then
            Try


                Dim myAdcontroller As String
                ' A configured controller seeds LastSucessFullADController only while that value
                ' is still empty. A controller that already worked in an earlier Init call
                ' therefore wins over the configured one.
                If (Not String.IsNullOrEmpty(ModXML.INI_AdController)) Then
                    If String.IsNullOrEmpty(LastSucessFullADController) Then
                        LastSucessFullADController = ModXML.INI_AdController
                    End If
                End If
                ' With nothing remembered or configured, this takes the logon server from the
                ' environment and strips its leading backslashes ("\\DC01" becomes "DC01"). It
                ' then resolves that name by DNS and uses its first IPv4 address. If there is
                ' none, adController stays empty and the binds below are serverless.
                If LastSucessFullADController = String.Empty Then
                    myAdcontroller = Environ("logonserver").Replace("\\", String.Empty)
                    For Each ipaddres As System.Net.IPAddress In System.Net.Dns.GetHostEntry(myAdcontroller).AddressList
                        WriteToEventLog("IPAdresslist: " & ipaddres.ToString)
                        If ipaddres.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
                            adController = ipaddres.ToString
                            WriteToEventLog("Used IP: " & adController)
                            Exit For
                        End If
                    Next
                Else
                    ' A remembered value starting with one of these keywords, compared
                    ' case-insensitively, selects a discovery rule instead of naming a host.
                    ' mydomain resolves the domain name itself, localserver uses the logon server,
                    ' and localdomain and myexchange ask GetDomainController for a controller in
                    ' this computer's site. Each rule takes the first IPv4 address found. A
                    ' successful bind stores that resolved address back, so a keyword is consulted
                    ' only until the first success.
                    If LastSucessFullADController.ToLower().StartsWith("mydomain") Then
                        WriteToEventLog("Use Function mydomain")
                        For Each ipaddres As System.Net.IPAddress In System.Net.Dns.GetHostEntry(domainName).AddressList
                            WriteToEventLog("IPAdresslist A: " & ipaddres.ToString)
                            If ipaddres.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
                                adController = ipaddres.ToString
                                WriteToEventLog("Used IP A: " & adController)

                                ' The reverse lookup only feeds the log. If it throws, control
                                ' still passes to the fallback in the outer Catch.
                                Dim lhostserver_2 As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(adController)
                                WriteToEventLog("Hostname A: " & lhostserver_2.HostName)

                                Exit For
                            End If
                        Next
                    ElseIf LastSucessFullADController.ToLower().StartsWith("localdomain") Then
                        WriteToEventLog("Use Function localdomain")
                        Dim mydomain As String = GetDomainController(domainName, "", True, userName, password)

                        For Each ipaddres As System.Net.IPAddress In System.Net.Dns.GetHostEntry(mydomain).AddressList
                            WriteToEventLog("IPAdresslist A: " & ipaddres.ToString)
                            If ipaddres.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
                                adController = ipaddres.ToString
                                WriteToEventLog("Used IP A: " & adController)

                                Dim lhostserver_2 As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(adController)
                                WriteToEventLog("Hostname A: " & lhostserver_2.HostName)

                                Exit For
                            End If
                        Next
                    ElseIf LastSucessFullADController.ToLower().StartsWith("localserver") Then
                        WriteToEventLog("Use Function localserver")
                        Dim myserver As String = Environ("logonserver").Replace("\\", String.Empty)
                        For Each ipaddres As System.Net.IPAddress In System.Net.Dns.GetHostEntry(myserver).AddressList
                            WriteToEventLog("IPAdresslist A: " & ipaddres.ToString)
                            If ipaddres.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
                                adController = ipaddres.ToString
                                WriteToEventLog("Used IP A: " & adController)

                                Dim lhostserver_3 As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(adController)
                                WriteToEventLog("Hostname A: " & lhostserver_3.HostName)

                                Exit For
                            End If
                        Next
                    ElseIf LastSucessFullADController.ToLower().StartsWith("myexchange") Then
                        WriteToEventLog("Use Function localdomain")
                        ' Logs the localdomain label and follows the same rule as that branch: a
                        ' site controller from GetDomainController, resolved to its first IPv4
                        ' address.
                        Dim myserver As String = GetDomainController(domainName, "", True, userName, password)
                        For Each ipaddres As System.Net.IPAddress In System.Net.Dns.GetHostEntry(myserver).AddressList
                            WriteToEventLog("IPAdresslist A: " & ipaddres.ToString)
                            If ipaddres.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
                                adController = ipaddres.ToString
                                WriteToEventLog("Used IP A: " & adController)

                                Dim lhostserver_3 As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(adController)
                                WriteToEventLog("Hostname A: " & lhostserver_3.HostName)

                                Exit For
                            End If
                        Next
                    Else
                        ' A value that is no keyword is used as the controller as it stands. After
                        ' a successful discovery it holds the IPv4 address stored at the end of
                        ' that run.
                        adController = LastSucessFullADController
                        WriteToEventLog("ADC Init - lastsuccessfull adcontroller: " & adController)
                    End If

                End If

                WriteToEventLog("AD-CONTROLLER: " & adController)
                ' Resolving the chosen controller also only feeds the log. A name that DNS cannot
                ' resolve raises here and sends control to the fallback.
                Dim lhostserver As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(adController)
                WriteToEventLog("Hostname AD-CONTROLLER: " & lhostserver.HostName)


                ' RootDSE is read first so that both naming contexts are known before the domain
                ' root is bound. A missing attribute makes the (0) index throw, which also leads
                ' to the fallback. IIf evaluates both of its branches, which does no harm here
                ' because both are plain strings.
                Using rootEntry As DirectoryEntry = New DirectoryEntry("LDAP://" & IIf(Not String.IsNullOrEmpty(adController), adController & "/", "") & "RootDSE", _userName, _password)
                    rootEntry.RefreshCache()
                    _domainConfigurationPath = rootEntry.Properties("configurationNamingContext")(0).ToString
                    WriteToEventLog("domainConfigurationPath: " & _domainConfigurationPath)
                    _domainRootPath = rootEntry.Properties("defaultNamingContext")(0).ToString
                    WriteToEventLog("domainRootPath: " & _domainRootPath)
                End Using

                _rootADEntry = New DirectoryEntry("LDAP://" & IIf(Not String.IsNullOrEmpty(adController), adController & "/", "") & domainPath, _userName, _password, AuthenticationTypes.Secure)
                ' The DirectoryEntry constructor does not contact the server; RefreshCache forces
                ' the bind. A wrong controller or bad credentials therefore surface here rather
                ' than at the first search.
                _rootADEntry.RefreshCache()
                ' Remembering the controller that worked, in its resolved form, lets the next Init
                ' call skip keyword handling and DNS.
                LastSucessFullADController = adController


            Catch ex As Exception
                ' Fallback: resolve the domain name to its addresses, probe each IPv4 one with
                ' CheckAdController, and keep the first that answers; the probe also refreshes the
                ' naming contexts. If no address answers, adController keeps the value from the
                ' failed attempt. Any failure in this block is swallowed, and the final bind below
                ' decides whether Init succeeds.
                Try

                    For Each ipaddres As System.Net.IPAddress In System.Net.Dns.GetHostEntry(domainName).AddressList
                        WriteToEventLog("ex IPAdresslist: " & ipaddres.ToString)
                        If ipaddres.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
                            If CheckAdController(ipaddres.ToString, domainPath, userName, password) Then
                                adController = ipaddres.ToString
                                WriteToEventLog("ex Used IP: " & adController)
                                Exit For
                            End If
                        End If
                    Next
                    _rootADEntry = New DirectoryEntry("LDAP://" & IIf(Not String.IsNullOrEmpty(adController), adController & "/", "") & domainPath, _userName, _password, AuthenticationTypes.Secure)
                    _rootADEntry.RefreshCache()
                    LastSucessFullADController = adController
                Catch ex_2 As Exception

                End Try
            End Try
        End If
        If _rootADEntry IsNot Nothing Then
            WriteToEventLog("ADC Init -Active Directory root..." & _rootADEntry.Path)
        End If
        ' Set on both paths, for a passed-in controller and a discovered one. Every later path
        ' built from _adController goes to this host.
        _adController = adController
        Try
            WriteToEventLog("ADC Init - Opening Active Directory root...")
            ' This bind rebuilds _rootADEntry even when discovery already bound it. Its exceptions
            ' are the only ones Init reports: they are logged and rethrown wrapped as "Failed to
            ' connect to Active Directory".
            _rootADEntry = New DirectoryEntry("LDAP://" & IIf(Not String.IsNullOrEmpty(_adController), _adController & "/", "") & domainPath, _userName, _password, AuthenticationTypes.Secure)
            WriteToEventLog("RootEntry: " & _rootADEntry.Path & " AType: " & _rootADEntry.AuthenticationType)
            _rootADEntry.RefreshCache()

            WriteToEventLog("ADC Init - Opening Active Directory Configuration root...")
            WriteToEventLog("ADC Init - _domainConfigurationPath..." & _domainConfigurationPath)
            ' _domainConfigurationPath is whatever the last RootDSE read stored, either in the
            ' discovery above or in CheckAdController. When no path is stored yet, it is read from
            ' the RootDSE of the controller in use here.
            If String.IsNullOrEmpty(_domainConfigurationPath) Then CheckAdController(_adController, domainPath, _userName, _password)
            ' The configuration entry goes to the same controller as the root, so the server
            ' lookups read the configuration partition of the controller already in use.
            ' RefreshCache makes a bad path fail here, inside the reported block.
            configurationADEntry = New DirectoryEntry("LDAP://" & IIf(Not String.IsNullOrEmpty(_adController), _adController & "/", "") & _domainConfigurationPath, _userName, _password, AuthenticationTypes.Secure)
            configurationADEntry.RefreshCache()
        Catch ex As Exception
            WriteToEventLog(ex.ToString(), Application.ProductName, EventLogEntryType.Error, "Application")
            Throw New Exception("Failed to connect to Active Directory", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Checks whether a connection to the given host can be established and reads 
    ''' the configuration and default naming contexts from it.
    ''' </summary>
    ''' <param name="host">Name of the host to connect to, or to the domain.</param>
    ''' <param name="domainPath">LDAP path of the domain</param>
    ''' <returns>True if the connection could be established, otherwise False.</returns>
    Private Function CheckAdController(host As String, domainPath As String, user As String, password As String) As Boolean
        ' Probes a controller by binding to the domain path on it and reading its RootDSE. Returns
        ' True only when the bind succeeds and both naming-context attributes are present. As a
        ' side effect it overwrites _domainConfigurationPath and _domainRootPath, which Init uses
        ' when no configuration path is stored yet. An empty host gives serverless paths, with
        ' RootDSE addressed under the domain DN.
        Dim hostPath As String
        Dim configPath As String

        If Not String.IsNullOrEmpty(host) Then
            hostPath = String.Format("LDAP://{0}/{1}", host, domainPath)
            configPath = String.Format("LDAP://{0}/RootDSE", host)
        Else
            hostPath = String.Format("LDAP://{0}", domainPath)
            configPath = String.Format("LDAP://{0}/RootDSE", domainPath)
        End If

        Try
            Using rootEntry As DirectoryEntry = New DirectoryEntry(hostPath, user, password)
                rootEntry.RefreshCache()

                ' Reading Properties on a fresh DirectoryEntry binds and fills its cache
                ' implicitly, so the RootDSE entry needs no explicit RefreshCache.
                Using rootEntry2 As DirectoryEntry = New DirectoryEntry(configPath, user, password)                    
                    _domainConfigurationPath = rootEntry2.Properties("configurationNamingContext")(0).ToString
                    WriteToEventLog("domainConfigurationPath: " & _domainConfigurationPath)
                    _domainRootPath = rootEntry2.Properties("defaultNamingContext")(0).ToString
                    WriteToEventLog("domainRootPath: " & _domainRootPath)
                End Using

                Return True
            End Using
        Catch ex As Exception
            ' Any failure, from an unreachable host to a missing naming-context attribute, is
            ' reported as False rather than propagated.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the actual (root) Active Directory Entry
    ''' </summary>
    ''' <returns><see cref="System.DirectoryServices.DirectoryEntry"/> object</returns>
    ''' <remarks>Performance critical operations should not use this function since 
    ''' the initalization of the DirectoryEntry is costly.</remarks>
    Private Function GetDirectoryObject() As DirectoryEntry
        ' Returns the one root entry, not a new one. A caller that closes the returned entry
        ' therefore closes _rootADEntry itself. Before Init has bound the root, reading its Path
        ' for the log raises a NullReferenceException.
        WriteToEventLog(String.Format("GetDirectoryObject - RETURN: {0}", _rootADEntry.Path))
        Return _rootADEntry
    End Function

    ''' <summary>
    ''' Escapes the special characters of a value that is placed into an LDAP filter.
    ''' </summary>
    Private Shared Function EscapeLdapFilterValue(ByVal value As String) As String
        ' Replaces backslash, asterisk, parentheses and NUL with a backslash and two hex digits,
        ' so these characters are matched literally instead of acting as wildcard or grouping:
        ' "a*(b)" becomes "a\2a\28b\29". The backslash is escaped too, otherwise a literal one
        ' would start an escape sequence. Nothing and "" come back unchanged, and every other
        ' character passes through.
        If String.IsNullOrEmpty(value) Then Return value
        Dim sb As New System.Text.StringBuilder()
        For Each c As Char In value
            Select Case c
                Case "\"c
                    sb.Append("\5c")
                Case "*"c
                    sb.Append("\2a")
                Case "("c
                    sb.Append("\28")
                Case ")"c
                    sb.Append("\29")
                Case ChrW(0)
                    sb.Append("\00")
                Case Else
                    sb.Append(c)
            End Select
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Returns the first found value of the given attribute name for 
    ''' a user <see cref="System.DirectoryServices.DirectoryEntry"/> object.
    ''' </summary>
    ''' <param name="entry"><see cref="System.DirectoryServices.DirectoryEntry"/> of a user.</param>
    ''' <param name="propertyName">Name of the AD attribute for which the value
    ''' is needed.</param>
    ''' <returns>String value of the queried AD attribute.</returns>
    Private Function GetProperty(ByVal entry As DirectoryEntry, ByVal propertyName As String) As String
        ' Returns only the first value, so further values of a multi-valued attribute are dropped.
        ' A missing attribute gives "" rather than Nothing.
        If entry.Properties.Contains(propertyName) Then
            Return entry.Properties(propertyName)(0).ToString()
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Returns a value as integer for the given attribute name for 
    ''' a user <see cref="System.DirectoryServices.DirectoryEntry"/> object.
    ''' </summary>
    ''' <param name="entry"><see cref="System.DirectoryServices.DirectoryEntry"/> of a user.</param>
    ''' <param name="propertyName">Name of the AD attribute for which the value
    ''' is needed.</param>
    ''' <returns>Integer value of the queried AD attribute or -1 if the property
    ''' does not exists or a value could not be converted.</returns>
    Private Function GetPropertyInteger(ByVal entry As DirectoryEntry, ByVal propertyName As String) As Integer
        ' A missing attribute and a value CInt cannot convert both yield -1, so a stored -1 cannot
        ' be told apart from either case. CInt rounds a fractional value to the nearest even
        ' integer.
        If entry.Properties.Contains(propertyName) Then
            Try

                Return CInt(entry.Properties(propertyName)(0))
            Catch ex As Exception
                Return -1
            End Try
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Returns the <see cref="System.DirectoryServices.DirectoryEntry"/> object
    ''' for the given string <paramref name="groupName"/> by an LDAP query.
    ''' </summary>
    ''' <param name="groupName">the name for the Active Directory group that
    ''' should be returned.</param>
    ''' <returns>A <see cref="System.DirectoryServices.DirectoryEntry"/> object or
    ''' null if the given string <paramref name="groupName"/> is not found in Active
    ''' Directory.</returns>
    Private Function GetGroupEntry(ByVal groupName As String) As DirectoryEntry
        ' Searches the subtree under the root for a group whose cn equals the escaped name.
        ' FindOne yields only the first match, or Nothing when there is none.
        Dim rootEntry As DirectoryEntry = GetDirectoryObject()

        Dim search As New DirectorySearcher
        ' A nonzero PageSize turns on paged searching, so result sets larger than the server's
        ' size limit arrive in pages of up to 9000 entries.
        search.PageSize = 9000
        search.SearchRoot = rootEntry
        search.Filter = "(&(objectClass=group)(cn=" & EscapeLdapFilterValue(groupName) & "))"
        search.SearchScope = SearchScope.Subtree

        Dim result As SearchResult = search.FindOne
        If Not result Is Nothing Then
            Return result.GetDirectoryEntry
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Provides  the mapping of the extended properties to Active Directory
    ''' </summary>
    Private Function FetchTheUser(ByVal entry As DirectoryEntry) As User
        ' Copies one directory object into a new User, attribute by attribute, mostly through
        ' GetProperty, so a missing attribute becomes an empty string. For a user without a home
        ' server it runs a second directory search. It also builds the OurDisplayName text that
        ' GetUserBysAMAccountName can parse back.
        Dim user As New User(GetProperty(entry, "sAMAccountName"))
        user.DisplayName = GetProperty(entry, "displayName")

        user.Mail = GetProperty(entry, "mail")

        user.givenName = GetProperty(entry, "givenname")

        user.sn = GetProperty(entry, "sn")

        user.initials = GetProperty(entry, "initials")
        user.Description = GetProperty(entry, "description")
        user.PhysicalDeliveryOfficeName = GetProperty(entry, "PhysicalDeliveryOfficeName")
        user.TelephoneNumber = GetProperty(entry, "telephoneNumber")

        ' The timestamp is turned into text by GetProperty and parsed back by CDate in the current
        ' culture. A missing attribute gives "", and CDate of that throws; the Catch logs it and
        ' whenCreated is not assigned here. whenChanged below behaves the same way.
        Try
            Dim dWhenCreated As Object = GetProperty(entry, "whenCreated")
            WriteToEventLog(String.Format("whenCreated: {0}", dWhenCreated))
            If Not dWhenCreated Is Nothing Then
                user.whenCreated = CDate(dWhenCreated)
            Else
                WriteToEventLog(String.Format("whenCreated is nothing! Set to: {0}", Now))
                user.whenCreated = Now
            End If
        Catch ex As Exception
            WriteToEventLog(ex.ToString)
        End Try
        
        Try
            Dim dWhenChanged As Object = GetProperty(entry, "whenChanged")
            WriteToEventLog(String.Format("whenChanged: {0}", dWhenChanged))
            If Not dWhenChanged Is Nothing Then
                user.whenChanged = CDate(dWhenChanged)
            Else
                WriteToEventLog(String.Format("whenChanged is nothing! Set to: {0}", Now))
                user.whenChanged = Now
            End If
        Catch ex As Exception
            WriteToEventLog(ex.ToString)
        End Try

        ' The delegate list is read only on request. Counts of 1 and of more than 1 both end with
        ' every value added; the split only changes what is logged. A read error is logged and
        ' keeps the values added before it.
        If ReadDelegateBL Then

            user.delegateBL.Clear()


            Try
                Select Case entry.Properties("msExchDelegateListBL").Count
                    Case 1
                        Dim delegateItem As String

                        delegateItem = entry.Properties("msExchDelegateListBL")(0).ToString
                        WriteToEventLog("read no ARRAY msExchDelegateListBL: " & delegateItem)
                        user.delegateBL.Add(delegateItem)

                    Case Is > 1
                        WriteToEventLog("msExchDelegateListBL entry Properties Count = " & entry.Properties("msExchDelegateListBL").Count.ToString)
                        Dim i As Integer
                        Dim delegateItem As String
                        For i = 0 To entry.Properties("msExchDelegateListBL").Count - 1
                            delegateItem = entry.Properties("msExchDelegateListBL")(i).ToString
                            WriteToEventLog("read ARRAY msExchDelegateListBL " & i.ToString & " --- Entry: " & delegateItem)
                            user.delegateBL.Add(delegateItem)
                        Next
                    Case Else
                        WriteToEventLog("msExchDelegateListBL entry Properties Count =  0")
                End Select
            Catch ex As Exception
                WriteToEventLog("ERROR msExchDelegateListBL: " & ex.Message)
            End Try

        End If

        ' The value comes back as text from GetProperty and is parsed by CBool, and a missing
        ' attribute means not hidden. Text that CBool cannot parse raises outside any Try and
        ' aborts FetchTheUser.
        Dim HideAddressList As String = GetProperty(entry, "msExchHideFromAddressLists")
        If Not String.IsNullOrEmpty(HideAddressList) Then
            user.HideFromAddressLists = CBool(HideAddressList)
        Else
            user.HideFromAddressLists = False
        End If

        ' Keeps only the last "/"-separated segment of msExchHomeServerName, without its "cn="
        ' prefix: "/o=Org/ou=Admin/cn=Configuration/cn=Servers/cn=MBX01" gives "MBX01". Replace is
        ' case-sensitive, so an upper-case "CN=" stays. An empty attribute splits into one empty
        ' segment and stays empty. GetUserHomeMDBBysAMAccountName parses the value the same way.
        Dim tmpExchangeHomeMDB As String = String.Empty
        Try

            tmpExchangeHomeMDB = GetProperty(entry, "msExchHomeServerName")
            Try
                Dim s1 As String() = Split(tmpExchangeHomeMDB, "/")

                tmpExchangeHomeMDB = s1(s1.GetUpperBound(0)).ToString
                tmpExchangeHomeMDB = tmpExchangeHomeMDB.Replace("cn=", "")
            Catch ex As Exception
                tmpExchangeHomeMDB = String.Empty
            End Try
        Catch ex As Exception
            tmpExchangeHomeMDB = String.Empty
        End Try
        user.ExchangeHomeMDB = tmpExchangeHomeMDB

        ' With no home server found, the address is looked up again through
        ' myADcontroller.GetUserByEmailAddressInROOT, which can search under the alternate root
        ' path, and that hit's home server is copied. The hit is itself built by FetchTheUser, so
        ' a copy that also lacks the attribute repeats this lookup. The repeat counter of
        ' GetUserByEmailAddressInROOT ends such a chain: it returns Nothing on the fifth call in a
        ' row with the same address. An empty Mail returns Nothing at once.
        If String.IsNullOrEmpty(user.ExchangeHomeMDB) Then
            WriteToEventLog("User-HomeMDB Nothing. Start...")

            Dim adUser As User = myADcontroller.GetUserByEmailAddressInROOT(user.Mail)
            If adUser IsNot Nothing Then
                WriteToEventLog("UserAD2 found. Start...")
                user.ExchangeHomeMDB = adUser.ExchangeHomeMDB
            End If
        End If

        ' memberOf is copied in full. An absent attribute enumerates as an empty collection and
        ' leaves MemberOf empty.
        user.MemberOf.Clear()
        For Each tmpMember In entry.Properties("memberOf")
            user.MemberOf.Add(tmpMember.ToString)
        Next


        ' Value is Nothing when the attribute is absent, a single object for one value and an
        ' Object array for several, hence the three branches. Array values are appended to what
        ' otherTelephone already holds, each followed by a space: "111" and "222" give "111 222 ".
        ' The indexing and GetUpperBound on an Object rely on late binding.
        Dim psummary As Object = entry.Properties("otherTelephone").Value
        If psummary Is Nothing Then
            user.otherTelephone = ""
        Else
            If Not IsArray(psummary) Then
                user.otherTelephone = psummary.ToString
            Else
                Dim i As Integer
                For i = 0 To psummary.GetUpperBound(0)
                    user.otherTelephone = user.otherTelephone & psummary(i).ToString & " "
                Next
            End If
        End If

        user.MailNickName = GetProperty(entry, "mailNickname")
        user.wWWHomepage = GetProperty(entry, "wWWHomepage")
        ' Unlike the phone lists, url values get a space only between elements: "a" and "b" give
        ' "a b".
        psummary = entry.Properties("url").Value
        If psummary Is Nothing Then
            user.url = ""
        Else
            If Not IsArray(psummary) Then
                user.url = psummary.ToString
            Else
                Dim i As Integer
                For i = 0 To psummary.GetUpperBound(0)
                    user.url = user.url & psummary(i).ToString & IIf(i = psummary.getupperbound(0), "", " ")
                Next
            End If
        End If


        user.streetAdress = GetProperty(entry, "streetAddress")
        user.postOfficeBox = GetProperty(entry, "postOfficeBox")
        user.l = GetProperty(entry, "l")
        user.st = GetProperty(entry, "st")
        user.postalCode = GetProperty(entry, "postalCode")
        user.CO = GetProperty(entry, "CO")
        user.UserPrincipalName = GetProperty(entry, "UserPrincipalName")
        ' Login gets the same sAMAccountName value that was passed to the User constructor.
        user.Login = GetProperty(entry, "sAMAccountName")

        user.logonWorkstations = GetProperty(entry, "logonWorkstations")
        user.profilePath = GetProperty(entry, "profilePath")
        user.scriptPath = GetProperty(entry, "scriptPath")
        user.homeDirectory = GetProperty(entry, "homeDirectory")
        user.homeDrive = GetProperty(entry, "homeDrive")
        user.homePhone = GetProperty(entry, "homePhone")
        ' otherHomePhone, otherPager, otherMobile, otherFacsimileTelephoneNumber and otherIpPhone
        ' below follow the otherTelephone pattern, trailing space included.
        psummary = entry.Properties("otherHomePhone").Value
        If psummary Is Nothing Then
            user.otherHomePhone = ""
        Else
            If Not IsArray(psummary) Then
                user.otherHomePhone = psummary.ToString
            Else
                Dim i As Integer
                For i = 0 To psummary.GetUpperBound(0)
                    user.otherHomePhone = user.otherHomePhone & psummary(i).ToString & " "
                Next
            End If
        End If

        user.pager = GetProperty(entry, "pager")
        psummary = entry.Properties("otherPager").Value
        If psummary Is Nothing Then
            user.otherPager = ""
        Else
            If Not IsArray(psummary) Then
                user.otherPager = psummary.ToString
            Else
                Dim i As Integer
                For i = 0 To psummary.GetUpperBound(0)
                    user.otherPager = user.otherPager & psummary(i).ToString & " "
                Next
            End If
        End If

        user.mobile = GetProperty(entry, "mobile")
        psummary = entry.Properties("otherMobile").Value
        If psummary Is Nothing Then
            user.otherMobile = ""
        Else
            If Not IsArray(psummary) Then
                user.otherMobile = psummary.ToString
            Else
                Dim i As Integer
                For i = 0 To psummary.GetUpperBound(0)
                    user.otherMobile = user.otherMobile & psummary(i).ToString & " "
                Next
            End If
        End If

        user.FacsimileTelephoneNumber = GetProperty(entry, "facsimileTelephoneNumber")
        psummary = entry.Properties("otherFacsimileTelephoneNumber").Value
        If psummary Is Nothing Then
            user.otherFacsimileTelephoneNumber = ""
        Else
            If Not IsArray(psummary) Then
                user.otherFacsimileTelephoneNumber = psummary.ToString
            Else
                Dim i As Integer
                For i = 0 To psummary.GetUpperBound(0)
                    user.otherFacsimileTelephoneNumber = user.otherFacsimileTelephoneNumber & psummary(i).ToString & " "
                Next
            End If
        End If

        user.ipPhone = GetProperty(entry, "ipPhone")
        psummary = entry.Properties("otherIpPhone").Value
        If psummary Is Nothing Then
            user.otherIpPhone = ""
        Else
            If Not IsArray(psummary) Then
                user.otherIpPhone = psummary.ToString
            Else
                Dim i As Integer
                For i = 0 To psummary.GetUpperBound(0)
                    user.otherIpPhone = user.otherIpPhone & psummary(i).ToString & " "
                Next
            End If
        End If
        user.info = GetProperty(entry, "info")
        user.title = GetProperty(entry, "title")
        user.department = GetProperty(entry, "department")
        user.company = GetProperty(entry, "company")
        user.manager = GetProperty(entry, "manager")
        user.cn = GetProperty(entry, "cn")
        user.DistinguishedName = GetProperty(entry, "distinguishedName")
        user.personalTitle = GetProperty(entry, "personalTitle")
        user.extensionName = GetProperty(entry, "extensionName")

        ' OurDisplayName is built as "sn, givenName [mail]", with both names trimmed: sn " Doe ",
        ' givenName "Jane" and mail M give "Doe, Jane [M]". With only one name there is no comma,
        ' and with neither, DisplayName is used instead. GetUserBysAMAccountName extracts the
        ' bracketed part when this text is passed back to it. An empty Mail leaves "[]".
        If Not String.IsNullOrEmpty(user.sn) Then
            user.OurDisplayName = user.sn.Trim
        End If

        If Not String.IsNullOrEmpty(user.givenName) Then
            user.OurDisplayName = user.OurDisplayName & IIf(String.IsNullOrEmpty(user.sn), "", ", ") & user.givenName.Trim
        End If

        ' If the display name is empty because of missing sn and givenName
        If String.IsNullOrEmpty(user.OurDisplayName) Then
            user.OurDisplayName = user.DisplayName
        End If
       

        user.OurDisplayName = user.OurDisplayName & " [" & user.Mail & "]"


        ' Read the extension attributes        
        user.xData(1) = GetProperty(entry, "extensionAttribute1")
        ' xData slots 1 to 15 match the attribute numbers; slot 0 is not written here.
        user.xData(2) = GetProperty(entry, "extensionAttribute2")
        user.xData(3) = GetProperty(entry, "extensionAttribute3")
        user.xData(4) = GetProperty(entry, "extensionAttribute4")
        user.xData(5) = GetProperty(entry, "extensionAttribute5")
        user.xData(6) = GetProperty(entry, "extensionAttribute6")
        user.xData(7) = GetProperty(entry, "extensionAttribute7")
        user.xData(8) = GetProperty(entry, "extensionAttribute8")
        user.xData(9) = GetProperty(entry, "extensionAttribute9")
        user.xData(10) = GetProperty(entry, "extensionAttribute10")
        user.xData(11) = GetProperty(entry, "extensionAttribute11")
        user.xData(12) = GetProperty(entry, "extensionAttribute12")
        user.xData(13) = GetProperty(entry, "extensionAttribute13")
        user.xData(14) = GetProperty(entry, "extensionAttribute14")
        user.xData(15) = GetProperty(entry, "extensionAttribute15")
        Return user
    End Function

    ''' <summary>
    ''' Searches the configuration partition for an msExchExchangeServer object with exactly this
    ''' name. Returns the second space-separated token of its serialNumber: a value "Version 15.1
    ''' (Build 2507.6)" would give "15.1". Only the first match is used. No match or an empty name
    ''' gives Nothing, and a serialNumber without a space throws at ms2(1).
    ''' </summary>
    Public Function GetExchangeServerVersionbyServername(ByVal Servername As String) As String
        If String.IsNullOrEmpty(Servername) Then Return Nothing

        Dim Entry As DirectoryEntry
        Dim Search As DirectorySearcher
        Dim Result As String = String.Empty


        Entry = configurationADEntry

        Search = New DirectorySearcher
        Search.PageSize = 9000

        WriteToEventLog(String.Format("GetExchangeServerVersionbyServername - DE: {0}", Entry.Path))

        Search.SearchRoot = Entry
        Search.Filter = "(&(objectClass=msExchExchangeServer)(name=" & EscapeLdapFilterValue(Servername) & "))"

        Search.SearchScope = SearchScope.Subtree

        Using Search
        Using SearchResults As SearchResultCollection = Search.FindAll
        WriteToEventLog(String.Format("GetExchangeServerVersionbyServername - Found {0} entries", SearchResults.Count))
        If SearchResults.Count > 0 Then
            For Each result2 As SearchResult In SearchResults
                Result = result2.Properties("serialNumber")(0).ToString()

                Dim ms2 As String() = Result.Split(New Char() {" "c})
                Result = ms2(1)

                ' Entry refers to configurationADEntry itself, so this closes that object.
                Entry.Close()
                Return Result
            Next
        End If
        End Using
        End Using

        Return Nothing
    End Function

    ''' <summary>
    ''' Runs the same configuration-partition search as GetExchangeServerVersionbyServername and
    ''' returns the same version token of the first match, or Nothing when there is none. It has no
    ''' check for an empty name.
    ''' </summary>
    Public Function GetAllExchangeServers(ByVal Servername As String) As String
        Dim Entry As DirectoryEntry
        Dim Search As DirectorySearcher
        Dim Result As String = String.Empty


        Entry = configurationADEntry

        WriteToEventLog(String.Format("GetAllExchangeServers - DE: {0}", Entry.Path))

        Search = New DirectorySearcher
        Search.PageSize = 9000
        Search.SearchRoot = Entry
        Search.Filter = "(&(objectClass=msExchExchangeServer)(name=" & EscapeLdapFilterValue(Servername) & "))"

        Search.SearchScope = SearchScope.Subtree

        Using Search
        Using SearchResults As SearchResultCollection = Search.FindAll
        WriteToEventLog(String.Format("GetAllExchangeServers - Found {0} entries", SearchResults.Count))
        If SearchResults.Count > 0 Then
            For Each result2 As SearchResult In SearchResults

                For Each SName As String In result2.Properties.PropertyNames

                    Try

                    Catch ex As Exception
                    End Try
                Next


                Result = result2.Properties("serialNumber")(0).ToString()

                Dim ms2 As String() = Result.Split(New Char() {" "c})
                Result = ms2(1)

                Entry.Close()
                Return Result
            Next
        End If
        End Using
        End Using

        Return Nothing
    End Function

    ''' <summary>
    ''' Gets the <see cref="User"/> object from Active Directory by the given 
    ''' distinguished name (dn). 
    ''' Note that this can be anything, since a group or an object also has
    ''' a distinguished name.
    ''' </summary>
    ''' <param name="distinguishedName">The distinguished name for which a 
    ''' <see cref="User"/> should be returned.</param>
    ''' <returns>The <see cref="User"/> object, which however, could contain 
    ''' information that is not at all related to a user if the given 
    ''' distinguished name is no real user name, 
    ''' e.g. a distinguished name that refers to a group.</returns>
    Public Function GetUserByCompleteDistinguishedName(ByVal distinguishedName As String) As User
        Dim userEntry As DirectoryEntry = New DirectoryEntry(distinguishedName, _userName, _password, AuthenticationTypes.Secure)
        userEntry.RefreshCache()
        Return FetchTheUser(userEntry)
    End Function

    ''' <summary>
    ''' Gets the <see cref="User"/> object from Active Directory by the given 
    ''' distinguished name (dn). 
    ''' Note that this can be anything, since a group or an object also has
    ''' a distinguished name.
    ''' </summary>
    ''' <param name="distinguishedName">The distinguished name for which a 
    ''' <see cref="User"/> should be returned.</param>
    ''' <returns>The <see cref="User"/> object, which however, could contain 
    ''' information that is not at all related to a user if the given 
    ''' distinguished name is no real user name, 
    ''' e.g. a distinguished name that refers to a group.</returns>
    Public Function GetUserByDistinguishedName(ByVal distinguishedName As String) As User

        Dim userEntry As DirectoryEntry
        ' The path gets the same controller prefix Init used, so the lookup reaches the controller
        ' that holds the root entry. After Init the account name contains a backslash unless it
        ' contains "=". The second branch is therefore reached only by an account name with "="
        ' and no backslash.
        If _userName.Contains("\") Then
            userEntry = New DirectoryEntry("LDAP://" & IIf(Not String.IsNullOrEmpty(_adController), _adController & "/", "") & distinguishedName, _userName, _password, AuthenticationTypes.Secure)

        Else
            userEntry = New DirectoryEntry("LDAP://" & IIf(Not String.IsNullOrEmpty(_adController), _adController & "/", "") & distinguishedName, _domainName & "\" & _userName, _password, AuthenticationTypes.Secure)
        End If
        userEntry.RefreshCache()

        Return FetchTheUser(userEntry)
    End Function

    ''' <summary>
    ''' Returns the <see cref="User"/> from the given email address.
    ''' </summary>
    ''' <param name="email">The email string, i.e. user@example.com.</param>
    ''' <returns>A <see cref="User"/> object or null if user could not be 
    ''' found.</returns>
    ''' <remarks>According to testing, the Proxyaddresses could be used to
    ''' retrieve the user.</remarks>
    Public Function GetUserByEmailAddress(ByVal email As String) As User
        ' Looks up the first object whose mail equals the address. The search runs under the root
        ' entry, or under Module1.UseOtherLdap when set, bound without explicit credentials. Only
        ' the mail attribute is matched. Returns Nothing for an empty address or when nothing
        ' matches. With several hits, the first one the server returns wins.
        If String.IsNullOrEmpty(email) Then Return Nothing

        Dim Entry As DirectoryEntry
        Dim Search As DirectorySearcher

        If String.IsNullOrEmpty(Module1.UseOtherLdap) Then
            Entry = GetDirectoryObject()
        Else
            Entry = New DirectoryEntry("LDAP://" & Module1.UseOtherLdap)
            WriteToEventLog(String.Format("GetUserByEmailAddress - LDAP Param: {0}", Module1.UseOtherLdap))
        End If


        Search = New DirectorySearcher
        Search.PageSize = 9000
        Search.SearchRoot = Entry
        Search.Filter = "(mail=" & EscapeLdapFilterValue(email) & ")"

        Search.SearchScope = SearchScope.Subtree

        Using Search
        Using SearchResults As SearchResultCollection = Search.FindAll
        WriteToEventLog(String.Format("GetUserByEmailAddress - Found {0} entries for {1}", SearchResults.Count, email))
        If SearchResults.Count > 0 Then
            For Each result As SearchResult In SearchResults
                WriteToEventLog("GetUserByEmailAddress - 1: " & email)
                Dim entry2 As DirectoryEntry = result.GetDirectoryEntry
                WriteToEventLog("GetUserByEmailAddress - 2: " & email)
                Dim newUser As User = FetchTheUser(entry2)
                WriteToEventLog("GetUserByEmailAddress - 3: " & email)

                ' When Entry came from GetDirectoryObject, this closes _rootADEntry.
                Entry.Close()
                WriteToEventLog("GetUserByEmailAddress - 4: " & email)
                Return newUser
            Next
        End If
        End Using
        End Using

        Return Nothing
    End Function

    ''' <summary>
    ''' Same lookup as GetUserByEmailAddress, but rooted at Module1.UseOtherRootLdap when that is
    ''' set. FetchTheUser calls it through myADcontroller to find a home server.
    ''' </summary>
    Public Function GetUserByEmailAddressInROOT(ByVal email As String) As User
        If String.IsNullOrEmpty(email) Then Return Nothing

        ' Repeat guard: a new address resets the counter to 0 and each immediate repeat adds 1.
        ' The fifth call in a row for one address, with the counter at 4, returns Nothing without
        ' searching. Any other address in between restarts the count, and a successful search does
        ' not reset it.
        If LastUserEMail = email Then
            GetSameUserCount = GetSameUserCount + 1
            If GetSameUserCount >= 4 Then
                Return Nothing
            End If
        Else
            GetSameUserCount = 0
        End If

        LastUserEMail = email

        Dim Entry As DirectoryEntry
        Dim Search As DirectorySearcher

        If String.IsNullOrEmpty(Module1.UseOtherRootLdap) Then
            Entry = GetDirectoryObject()
        Else
            Entry = New DirectoryEntry("LDAP://" & Module1.UseOtherRootLdap)
            WriteToEventLog(String.Format("GetUserByEmailAddressInROOT - LDAP Param: {0}", Module1.UseOtherRootLdap))
        End If


        Search = New DirectorySearcher
        Search.PageSize = 9000
        Search.SearchRoot = Entry
        Search.Filter = "(mail=" & EscapeLdapFilterValue(email) & ")"

        Search.SearchScope = SearchScope.Subtree

        Using Search
        Using SearchResults As SearchResultCollection = Search.FindAll
        WriteToEventLog(String.Format("GetUserByEmailAddressInROOT - Found {0} entries", SearchResults.Count))
        If SearchResults.Count > 0 Then
            For Each result As SearchResult In SearchResults
                WriteToEventLog("GetUserByEmailAddressInROOT - 1")
                Dim entry2 As DirectoryEntry = result.GetDirectoryEntry
                WriteToEventLog("GetUserByEmailAddressInROOT - 2")
                Dim newUser As User = FetchTheUser(entry2)
                WriteToEventLog("GetUserByEmailAddressInROOT - 3")

                Entry.Close()
                WriteToEventLog("GetUserByEmailAddressInROOT - 4")
                Return newUser
            Next
        End If
        End Using
        End Using

        Return Nothing
    End Function

    ''' <summary>
    ''' Gets the <see cref="User"/> object from Active Directory by the given 
    ''' samAccountName. 
    ''' </summary>
    ''' <param name="sAMAccountNameOrEMail">The samAccountName for which a <see cref="User"/>
    ''' should be returned.
    ''' If samAccountName starts with cn= treated as distinguished name
    ''' </param>
    ''' <returns>The <see cref="User"/> object or null if no user with 
    ''' the given samAccountName can be found.</returns>
    Public Function GetUserBysAMAccountName(ByVal sAMAccountNameOrEMail As String) As User
        ' Accepts an account name, a distinguished name, a mail address or an OurDisplayName text,
        ' and dispatches by form. Text in square brackets is extracted first. Then a "cn=" prefix
        ' goes to GetUserByDistinguishedName, an "@" goes to GetUserByMail, and anything else is
        ' matched against samAccountName. Returns Nothing when the account search finds nothing.
        Dim Entry As DirectoryEntry
        Dim Search As DirectorySearcher
        Dim result2 As User
        Dim SearchResults As SearchResultCollection

        Dim resUser As String = sAMAccountNameOrEMail

        WriteToEventLog(String.Format("GetUserBysAMAccountName - Entry user: {0}", sAMAccountNameOrEMail))

        ' "Doe, Jane [M]" becomes "M". Empty brackets, as in "Doe, Jane []", leave the input
        ' unchanged, so it is searched as an account name with the brackets in it. A "[" without a
        ' later "]" makes Substring throw.
        If sAMAccountNameOrEMail.IndexOf("[") > -1 Then
            resUser = sAMAccountNameOrEMail.Substring(sAMAccountNameOrEMail.IndexOf("[") + 1)
            resUser = resUser.Substring(0, resUser.IndexOf("]"))
        Else
            resUser = String.Empty
        End If

        If Not String.IsNullOrEmpty(resUser) Then
            sAMAccountNameOrEMail = resUser
        End If
        WriteToEventLog(String.Format("GetUserBysAMAccountName - ResUser: {0}", sAMAccountNameOrEMail))

        ' The distinguished-name test is a case-insensitive prefix check. A DN whose first RDN is
        ' not cn= therefore falls through to the "@" test and the account search.
        If sAMAccountNameOrEMail.ToLower.StartsWith("cn=") Then
            Return GetUserByDistinguishedName(sAMAccountNameOrEMail)
        Else
            If sAMAccountNameOrEMail.IndexOf("@") > -1 Then
                Return GetUserByMail(sAMAccountNameOrEMail)
            End If
        End If


        If String.IsNullOrEmpty(Module1.UseOtherLdap) Then
            Entry = GetDirectoryObject()
        Else
            Entry = New DirectoryEntry("LDAP://" & Module1.UseOtherLdap)
            WriteToEventLog(String.Format("GetUserBysAMAccountName - LDAP Param: {0}", Module1.UseOtherLdap))
        End If


        Search = New DirectorySearcher
        Search.PageSize = 9000
        Search.SearchRoot = Entry
        Search.Filter = "(samAccountName=" & EscapeLdapFilterValue(sAMAccountNameOrEMail) & ")"
        Search.SearchScope = SearchScope.Subtree

        Using Search
        SearchResults = Search.FindAll
        Using SearchResults
        WriteToEventLog(String.Format("GetUserBysAMAccountName - Found {0} entries for {1}", SearchResults.Count, sAMAccountNameOrEMail))
        If SearchResults.Count > 0 Then
            For Each result As SearchResult In SearchResults
                WriteToEventLog("GetUserBysAMAccountName - 1: " & sAMAccountNameOrEMail)
                Dim entry2 As DirectoryEntry = result.GetDirectoryEntry
                WriteToEventLog("GetUserBysAMAccountName - 2: " & sAMAccountNameOrEMail)
                result2 = FetchTheUser(entry2)
                WriteToEventLog("GetUserBysAMAccountName - 3: " & sAMAccountNameOrEMail)

                Entry.Close()
                WriteToEventLog("GetUserBysAMAccountName - 4: " & sAMAccountNameOrEMail)
                Return result2
            Next
        End If
        End Using
        End Using

        Return Nothing

    End Function

    ''' <summary>
    ''' Same search as GetUserByEmailAddress, without its empty-address check.
    ''' GetUserBysAMAccountName calls it for input that contains "@".
    ''' </summary>
    Public Function GetUserByMail(ByVal Mailadress As String) As User
        Dim Entry As DirectoryEntry
        Dim Search As DirectorySearcher

        If String.IsNullOrEmpty(Module1.UseOtherLdap) Then
            Entry = GetDirectoryObject()
        Else
            Entry = New DirectoryEntry("LDAP://" & Module1.UseOtherLdap)
            WriteToEventLog(String.Format("GetUserByMail - LDAP Param: {0}", Module1.UseOtherLdap))
        End If


        Search = New DirectorySearcher
        Search.PageSize = 9000
        Search.SearchRoot = Entry
        Search.Filter = "(mail=" & EscapeLdapFilterValue(Mailadress) & ")"
        Search.SearchScope = SearchScope.Subtree

        Using Search
        Using SearchResults As SearchResultCollection = Search.FindAll
        WriteToEventLog(String.Format("GetUserByMail - Found {0} entries for {1}", SearchResults.Count, Mailadress))
        If SearchResults.Count > 0 Then
            For Each result As SearchResult In SearchResults
                WriteToEventLog("GetUserByMail - 1: " & Mailadress)
                Dim entry2 As DirectoryEntry = result.GetDirectoryEntry
                WriteToEventLog("GetUserByMail - 2: " & Mailadress)
                Dim newUser As User = FetchTheUser(entry2)
                WriteToEventLog("GetUserByMail - 3: " & Mailadress)

                Entry.Close()
                WriteToEventLog("GetUserByMail - 4: " & Mailadress)
                Return newUser
            Next
        End If
        End Using
        End Using

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the home server name of the first matching account, parsed as in FetchTheUser.
    ''' Returns "" when the account exists without msExchHomeServerName, and Nothing when no account
    ''' matches.
    ''' </summary>
    Public Function GetUserHomeMDBBysAMAccountName(ByVal sAMAccountName As String) As String
        Dim Entry As DirectoryEntry
        Dim Search As DirectorySearcher

        If String.IsNullOrEmpty(Module1.UseOtherLdap) Then
            Entry = GetDirectoryObject()
        Else
            Entry = New DirectoryEntry("LDAP://" & Module1.UseOtherLdap)
            WriteToEventLog(String.Format("GetUserHomeMDBBysAMAccountName - LDAP Param: {0}", Module1.UseOtherLdap))
        End If


        Search = New DirectorySearcher
        Search.PageSize = 9000
        Search.SearchRoot = Entry
        Search.Filter = "(samAccountName=" & EscapeLdapFilterValue(sAMAccountName) & ")"

        Search.SearchScope = SearchScope.Subtree

        Using Search
        Using SearchResults As SearchResultCollection = Search.FindAll
        WriteToEventLog(String.Format("GetUserHomeMDBBysAMAccountName - Found {0} entries", SearchResults.Count))
        If SearchResults.Count > 0 Then
            For Each result As SearchResult In SearchResults
                Dim entry2 As DirectoryEntry = result.GetDirectoryEntry
                Dim UsersHomeMDB As String = GetProperty(entry2, "msExchHomeServerName")
                WriteToEventLog(String.Format("UsersHomeMDB complete {0} ", UsersHomeMDB))
                Try
                    Dim s1 As String() = Split(UsersHomeMDB, "/")
                    UsersHomeMDB = s1(s1.GetUpperBound(0)).ToString
                    UsersHomeMDB = UsersHomeMDB.Replace("cn=", "")

                Catch ex As Exception
                    WriteToEventLog("ERROR: " & sAMAccountName & " UsersHomeMDB not found")
                End Try

                Entry.Close()
                Return UsersHomeMDB
            Next
        End If
        End Using
        End Using

        Return Nothing
    End Function

    ''' <summary>
    ''' Lists persons as Users, leaving out those whose DisplayName starts with "SystemMailbox"
    ''' (case-sensitive). It applies no other filter, so users without a mail address are included.
    ''' A failure on one user is logged and skips only that user. A failure of the search itself is
    ''' logged, and the users gathered so far are returned.
    ''' </summary>
    Public Function GetAllExchangeServerUsers() As List(Of User)

        ' Define the list of users to return
        Dim users As New List(Of User)()
        Try
            ' Get the root of the directory
            Dim Entry As DirectoryEntry
            WriteToEventLog(String.Format("GetAllExchangeServerUsers - Searching mail-enabled users for Exchange Server {0}", _exchangeServer))

            If String.IsNullOrEmpty(Module1.UseOtherLdap) Then
                Entry = GetDirectoryObject()
            Else
                Entry = New DirectoryEntry("LDAP://" & Module1.UseOtherLdap)
                WriteToEventLog(String.Format("GetAllExchangeServerUsers - Searching mail-enabled users LDAP Param: {0}", Module1.UseOtherLdap))
            End If

            ' Create an LDAP search for the current root
            Dim search As New DirectorySearcher()

            search.PageSize = 9000
            search.SearchRoot = Entry

            ' Build the LDAP query - take the default collection of home MDBs,
            ' find every user that has any of the IS mailbox stores as default.
            ' Only top-level stores are considered
            Dim ldapQuery As String = "(|"
            Dim tempMDB As String

            For Each tempMDB In _homeMDB
                ldapQuery = ldapQuery & "(homeMDB=" & tempMDB & ")"
            Next

            ldapQuery = ldapQuery & ")"

            ldapQuery = "(homemdb=*)"

            Dim Limit As String = String.Empty

            ' With Limit empty and ldapQuery set just above, the filter sent is
            ' "(&(objectClass=user)(objectCategory=person)(homemdb=*))": every person with any
            ' homeMDB value.
            search.Filter = "(&(objectClass=user)(objectCategory=person)" & Limit & ldapQuery & ")"
            WriteToEventLog(String.Format("GetAllExchangeServerUsers - Search filter: {0}", [search].Filter))

            search.SearchScope = SearchScope.Subtree

            ' Perform the search
            Dim searchResults As SearchResultCollection = search.FindAll
            WriteToEventLog(String.Format("GetAllExchangeServerUsers - Found {0} entries", searchResults.Count))

            ' If we have results, go through them and fetch the users
            If searchResults.Count > 0 Then
                Dim minCounter As Integer = 0
                For Each result As SearchResult In searchResults
                    If minCounter <= 0 Then
                        minCounter = 20
                    End If
                    minCounter -= 1

                    Try
                        Dim userEntry As DirectoryEntry = result.GetDirectoryEntry()
                        Dim UserAD As User = FetchTheUser(userEntry)

                        Dim pro As Boolean = True
                        If UserAD.DisplayName.StartsWith("SystemMailbox") Then
                            pro = False
                        End If
                        If pro Then
                            users.Add(UserAD)

                        End If
                    Catch ex As Exception
                        WriteToEventLog("ERROR LINE GetAllExchangeServerUsers: " + ex.ToString)

                    End Try
                Next
            End If

            Entry.Close()
            WriteToEventLog("")

        Catch ex As Exception
            WriteToEventLog("ERROR: " + ex.ToString)
        End Try

        ' Return the list of allocated users
        Return users
    End Function

    ''' <summary>
    ''' Lists persons that have a homeMDB and keeps those that
    ''' CheckForAddUserWithoutExtensionAttribut accepts. Any exception, including one from
    ''' FetchTheUser for a single user, ends the loop, and the users collected so far are returned.
    ''' </summary>
    Public Function GetAllUsers() As List(Of User)

        ' Define the list of users to return
        Dim users As New List(Of User)()

        Try
            ' Get the root of the directory
            Dim Entry As DirectoryEntry

            If String.IsNullOrEmpty(Module1.UseOtherLdap) Then
                Entry = GetDirectoryObject()
            Else
                Entry = New DirectoryEntry("LDAP://" & Module1.UseOtherLdap)
                WriteToEventLog(String.Format("GetAllUsers - LDAP Param: {0}", Module1.UseOtherLdap))
            End If


            ' Create an LDAP search for the current root
            Dim search As New DirectorySearcher()

            search.PageSize = 9000
            search.SearchRoot = Entry

            ' Setting Sort asks the server to return results ordered by sn, so the list comes back
            ' in that order without sorting here.
            search.Sort.PropertyName = "sn"
            search.Sort.Direction = SortDirection.Ascending

            ' Find every person that has a home MDB

            search.Filter = "(&(objectClass=user)(objectCategory=person)(homeMDB=*))"
            search.SearchScope = SearchScope.Subtree

            ' Perform the search
            Dim searchResults As SearchResultCollection = search.FindAll
            WriteToEventLog(String.Format("GetAllUsers - Found {0} entries", searchResults.Count))
            ' If we have results, go through them and fetch the users
            If searchResults.Count > 0 Then
                For Each result As SearchResult In searchResults
                    Dim newUser As User = FetchTheUser(result.GetDirectoryEntry())
                    Dim addUser As Boolean = CheckForAddUserWithoutExtensionAttribut(newUser)
                    If addUser Then
                        users.Add(newUser)
                        WriteToEventLog(String.Format("User {0} added", newUser.Login))
                    Else
                        WriteToEventLog(String.Format("User {0} not added", newUser.Login))
                    End If
                Next
            End If

            Entry.Close()


            Return users

        Catch ex As Exception
            WriteToEventLog("ERROR GetAllUsers: " + ex.ToString)
            Return users
        End Try

    End Function

    ''' <summary>
    ''' Returns False when Mail is empty or the account looks like a system mailbox. That covers a
    ''' DisplayName starting with "SystemMailbox" (case-sensitive) and a Mail starting with
    ''' "systemmailbox". It also covers a UserPrincipalName starting with "systemmailbox",
    ''' "healthmailbox", "discoverysearchmailbox", "federatedemail" or "migration."; both sides of
    ''' those tests are lower-cased. The checks only ever set Result to False, so one match is
    ''' enough. An exception is swallowed, and Result stays as the checks had left it.
    ''' </summary>
    Public Function CheckForAddUserWithoutExtensionAttribut(ByVal user As User) As Boolean
        Dim Result As Boolean = True
        Try
            WriteToEventLog(String.Format("User {0} checked for Add", user.Login))

            If String.IsNullOrEmpty(user.Mail) Then
                WriteToEventLog(String.Format("User {0} Mail is Empty", user.Login))
                Result = False
            End If

            If user.DisplayName.StartsWith("SystemMailbox") Then
                WriteToEventLog(String.Format("User {0} is SystemMailbox", user.Login))
                Result = False
            End If

            If user.UserPrincipalName.ToLower.StartsWith("SystemMailbox".ToLower) Then
                WriteToEventLog(String.Format("User {0} is SystemMailbox", user.Login))
                Result = False
            End If

            If user.Mail.ToLower.StartsWith("SystemMailbox".ToLower) Then
                WriteToEventLog(String.Format("User {0} is SystemMailbox", user.Login))
                Result = False
            End If

            If user.UserPrincipalName.ToLower.StartsWith("HealthMailbox".ToLower) Then
                WriteToEventLog(String.Format("User {0} is HealthMailbox", user.Login))
                Result = False
            End If


            If user.UserPrincipalName.ToLower.StartsWith("DiscoverySearchMailbox".ToLower) Then
                WriteToEventLog(String.Format("User {0} is DiscoverySearchMailbox", user.Login))
                Result = False
            End If

            If user.UserPrincipalName.ToLower.StartsWith("FederatedEmail".ToLower) Then
                WriteToEventLog(String.Format("User {0} is FederatedEmail", user.Login))
                Result = False
            End If

            If user.UserPrincipalName.ToLower.StartsWith("Migration.".ToLower) Then
                WriteToEventLog(String.Format("User {0} is Migration.", user.Login))
                Result = False
            End If

            If String.IsNullOrEmpty(user.Mail) Then
                WriteToEventLog(String.Format("User {0} not added because EMPTY Mail Adress", user.Login))
                Result = False
            End If


        Catch ex As Exception

        End Try

        WriteToEventLog(String.Format("User {0} checkresult {1}", user.Login, Result.ToString))
        Return Result

    End Function

   
    ''' <summary>
    ''' Lists persons with a homeMDB that changed on or after the start of the given day, filtered
    ''' by CheckForAddUserWithoutExtensionAttribut. There is no Try, so a search or mapping error
    ''' propagates to the caller and the root is not closed.
    ''' </summary>
    Public Function GetAllWhenChangedUsers(ByVal newerthen As Date) As List(Of User)

        ' Define the list of users to return
        Dim users As New List(Of User)()

        Dim Entry As DirectoryEntry

        If String.IsNullOrEmpty(Module1.UseOtherLdap) Then
            Entry = GetDirectoryObject()
        Else
            Entry = New DirectoryEntry("LDAP://" & Module1.UseOtherLdap)
            WriteToEventLog(String.Format("GetAllUsers - LDAP Param: {0}", Module1.UseOtherLdap))
        End If


        ' Create an LDAP search for the current root
        Dim search As New DirectorySearcher()

        search.PageSize = 9000
        search.SearchRoot = Entry

        ' Mono's DirectorySearcher has no Sort (NotImplementedException); the order does not matter here.
        Try
            search.Sort.PropertyName = "sn"
            search.Sort.Direction = SortDirection.Ascending
        Catch ex As NotImplementedException
        End Try


        ' The time of day is dropped, and the threshold string is the calendar day's digits
        ' followed by "000000.0Z". Every time on the same day therefore gives the same threshold:
        ' midnight at the start of that day. The directory reads it as UTC, since no time-zone
        ' conversion is applied.
        newerthen = DateSerial(newerthen.Year, newerthen.Month, newerthen.Day)

        Dim myNewerThen As String = String.Format("{0:yyyyMMdd}000000.0Z", newerthen)


        ' Find every person with a home MDB that was changed since the given date

        search.Filter = "(&(objectClass=user)(objectCategory=person)(homeMDB=*)(whenchanged>=" & myNewerThen & "))"
        search.SearchScope = SearchScope.Subtree

        ' Perform the search
        Dim searchResults As SearchResultCollection = search.FindAll
        WriteToEventLog(String.Format("GetAllUsers - Found {0} entries. WhenChanged {1}", searchResults.Count, myNewerThen))

        ' If we have results, go through them and fetch the users
        If searchResults.Count > 0 Then
            For Each result As SearchResult In searchResults


                Dim newUser As User = FetchTheUser(result.GetDirectoryEntry())
                Dim addUser As Boolean = CheckForAddUserWithoutExtensionAttribut(newUser)
                If addUser Then
                    users.Add(newUser)
                    WriteToEventLog(String.Format("User {0} added", newUser.Login))
                Else
                    WriteToEventLog(String.Format("User {0} not added", newUser.Login))
                End If
            Next
        End If

        Entry.Close()

        Return users
    End Function

    ''' <summary>
    ''' Same as GetAllWhenChangedUsers but compares whencreated. It returns persons with a homeMDB
    ''' created on or after the start of the given day, with the day truncated and formatted the
    ''' same way.
    ''' </summary>
    Public Function GetAllNewUsers(ByVal newerthen As Date) As List(Of User)

        ' Define the list of users to return
        Dim users As New List(Of User)()

        Dim Entry As DirectoryEntry

        If String.IsNullOrEmpty(Module1.UseOtherLdap) Then
            Entry = GetDirectoryObject()
        Else
            Entry = New DirectoryEntry("LDAP://" & Module1.UseOtherLdap)
            WriteToEventLog(String.Format("GetAllUsers - LDAP Param: {0}", Module1.UseOtherLdap))
        End If


        ' Create an LDAP search for the current root
        Dim search As New DirectorySearcher()

        search.PageSize = 9000


        search.SearchRoot = Entry

        search.Sort.PropertyName = "sn"
        search.Sort.Direction = SortDirection.Ascending

        newerthen = DateSerial(newerthen.Year, newerthen.Month, newerthen.Day)

        Dim myNewerThen As String = String.Format("{0:yyyyMMdd}000000.0Z", newerthen)


        ' Find every person with a home MDB that was created since the given date

        search.Filter = "(&(objectClass=user)(objectCategory=person)(homeMDB=*)(whencreated>=" & myNewerThen & "))"
        search.SearchScope = SearchScope.Subtree

        ' Perform the search
        Dim searchResults As SearchResultCollection = search.FindAll
        WriteToEventLog(String.Format("GetAllUsers - Found {0} entries. Newerthen {1}", searchResults.Count, myNewerThen))

        ' If we have results, go through them and fetch the users
        If searchResults.Count > 0 Then
            For Each result As SearchResult In searchResults


                Dim newUser As User = FetchTheUser(result.GetDirectoryEntry())
                Dim addUser As Boolean = CheckForAddUserWithoutExtensionAttribut(newUser)
                If addUser Then
                    users.Add(newUser)
                    WriteToEventLog(String.Format("User {0} added", newUser.Login))
                Else
                    WriteToEventLog(String.Format("User {0} not added", newUser.Login))
                End If
            Next
        End If

        Entry.Close()

        Return users
    End Function


    ''' <summary>
    ''' Returns the group names in the account's MemberOf by cutting each DN between its first three
    ''' characters and its first comma: "CN=Sales,OU=Groups,DC=example,DC=com" gives "Sales". The
    ''' cut assumes a three-character prefix such as "CN=" and also stops at an escaped comma. An
    ''' unknown account leaves res Nothing; the resulting exception is swallowed and an empty list
    ''' is returned.
    ''' </summary>
    Public Function GetUserMemberOf(ByVal searchUserName As String) As List(Of String)
        Dim Result As New List(Of String)
        Dim search As DirectorySearcher = Nothing
        Try
            Dim searchRoot As DirectoryEntry
            If String.IsNullOrEmpty(Module1.UseOtherLdap) Then
                searchRoot = GetDirectoryObject()
            Else
                searchRoot = New DirectoryEntry("LDAP://" & Module1.UseOtherLdap)
                WriteToEventLog(String.Format("GetUserMemberOf - LDAP Param: {0}", Module1.UseOtherLdap))
            End If

            search = New DirectorySearcher
            search.PageSize = 9000


            search.SearchRoot = searchRoot
            search.Filter = "(&(objectClass=User) (sAMAccountName=" & EscapeLdapFilterValue(searchUserName) & "))"
            ' Only MemberOf is requested, so the search result carries no other attributes.
            search.PropertiesToLoad.Add("MemberOf")
            Dim res As SearchResult
            res = search.FindOne
            For propCount As Integer = 0 To res.Properties("MemberOf").Count - 1
                Dim temp As String = res.Properties("MemberOf")(propCount).ToString
                Result.Add(temp.Substring(3, temp.IndexOf(",") - 3))
            Next
        Catch
            
        Finally
            search.Dispose()
        End Try
        Return Result
    End Function


    ''' <summary>
    ''' Returns the name of every group under the search root: each entry's RDN with its first three
    ''' characters dropped ("CN=Sales" gives "Sales"). An error is logged and ends the listing with
    ''' the names gathered so far.
    ''' </summary>
    Public Function GetAllGroupsAsList() As List(Of String)
        Dim Result As New List(Of String)
        Dim search As DirectorySearcher = Nothing
        Try
            Dim searchRoot As DirectoryEntry
            If String.IsNullOrEmpty(Module1.UseOtherLdap) Then
                searchRoot = GetDirectoryObject()
            Else
                searchRoot = New DirectoryEntry("LDAP://" & Module1.UseOtherLdap)
                WriteToEventLog(String.Format("GetAllGroups - LDAP Param: {0}", Module1.UseOtherLdap))
            End If


            search = New DirectorySearcher
            search.PageSize = 9000
            search.SearchRoot = searchRoot
            search.Filter = String.Concat(New String() {"(&(objectClass=Group))"})
            search.SearchScope = SearchScope.Subtree
            search.PropertiesToLoad.Add("Name")
            Dim searchResults As SearchResultCollection = search.FindAll
            For Each res As SearchResult In searchResults
                Dim de As DirectoryEntry = res.GetDirectoryEntry
                Dim temp As String = de.Name.ToString
                Result.Add(temp.Substring(3))
            Next
        Catch ex As Exception
            WriteToEventLog("MBox GetAllGroupsAsList")
        Finally
            search.Dispose()
        End Try
        Return Result

    End Function

    ''' <summary>
    ''' Finds every object, of any class, whose CN equals the escaped name, and returns the
    ''' sAMAccountName of each of its members. Members without one are skipped. Each member DN is
    ''' bound serverless and without explicit credentials. An error anywhere stops the walk, is
    ''' written to Trace, and the names gathered so far are returned.
    ''' </summary>
    Public Function GetGroupMembers(ByVal strGroup As String) As List(Of String)
        Dim list As New List(Of String)
        Try
            Dim searchRoot As DirectoryEntry
            If String.IsNullOrEmpty(Module1.UseOtherLdap) Then
                searchRoot = GetDirectoryObject()
            Else
                searchRoot = New DirectoryEntry("LDAP://" & Module1.UseOtherLdap)
                WriteToEventLog(String.Format("GetGroupMembers - LDAP Param: {0}", Module1.UseOtherLdap))
            End If

            Dim search As New DirectorySearcher(searchRoot, "(CN=" & EscapeLdapFilterValue(strGroup) & ")")
            search.PageSize = 9000
            Dim results As SearchResultCollection = search.FindAll()
            For Each result As SearchResult In results
                Dim member As String
                For Each member In result.Properties("member")
                    Dim ent As DirectoryEntry = New DirectoryEntry("LDAP://" & member)
                    Dim obj As Object = ent.Properties("sAMAccountName").Value
                    If (obj IsNot Nothing) Then
                        list.Add(obj.ToString())
                    End If
                Next
            Next
        Catch ex As Exception
            Trace.Write(ex.Message)
        End Try
        Return list
    End Function

    ''' <summary>
    ''' Two passes share one searcher. The first takes every person, with or without a mailbox,
    ''' except DisplayNames starting with "SystemMailbox". The second takes every group that has a
    ''' mail address, mapped by FetchGroupAsUser. A failure on a single object is logged with its
    ''' path and skips it. The result lists persons first, then groups.
    ''' </summary>
    Public Function GetAllUsers_And_Groups() As List(Of User)
        ' Define the list of users to return
        Dim users As New List(Of User)()

        Try
            ' Get the root of the directory
            Dim Entry As DirectoryEntry

            If String.IsNullOrEmpty(Module1.UseOtherLdap) Then
                Entry = GetDirectoryObject()
            Else
                Entry = New DirectoryEntry("LDAP://" & Module1.UseOtherLdap)
                WriteToEventLog(String.Format("GetAllUsers_And_Groups - LDAP Param: {0}", Module1.UseOtherLdap))
            End If


            ' Create an LDAP search for the current root
            Dim search As New DirectorySearcher()
            search.PageSize = 9000
            search.SearchRoot = Entry
            search.Sort.PropertyName = "sn"
            search.Sort.Direction = SortDirection.Ascending
            search.Filter = "(&(objectClass=user)(objectCategory=person))"
            search.SearchScope = SearchScope.Subtree

            ' Perform the search
            Dim searchResults As SearchResultCollection = search.FindAll
            WriteToEventLog(String.Format("GetAllUsers_And_Groups - Found {0} entries", searchResults.Count))
            ' If we have results, go through them and fetch the users
            If searchResults.Count > 0 Then
                For Each result As SearchResult In searchResults
                    Try
                        Dim newUser As User = FetchTheUser(result.GetDirectoryEntry())

                        Dim pro As Boolean = True
                        If newUser.DisplayName.StartsWith("SystemMailbox") Then
                            pro = False
                        End If

                        If pro Then users.Add(newUser)

                    Catch ex As Exception
                        WriteToEventLog(String.Format("ERROR 1 - GetAllUsers_And_Groups {0}", result.Path & " --- " & ex.ToString))

                    End Try
                Next
            End If
            Entry.Close()

            search.SearchRoot = Entry
            search.Filter = "(objectClass=group)"
            search.SearchScope = SearchScope.Subtree
            ' The searcher still carries the sn sort and paging from the person pass; only the
            ' filter changes.
            searchResults = search.FindAll


            ' If we have results, go through them and fetch users

            If searchResults.Count > 0 Then
                For Each result As SearchResult In searchResults

                    Dim userEntry As DirectoryEntry = Nothing
                    Try
                        userEntry = result.GetDirectoryEntry()
                        ' FetchGroupAsUser returns Nothing on failure. The Mail test then throws
                        ' and lands in the per-object Catch.
                        Dim newUser As User = FetchGroupAsUser(result.GetDirectoryEntry())
                        If newUser.Mail <> String.Empty Then
                            users.Add(newUser)
                        End If
                    Catch ex As Exception
                        WriteToEventLog(String.Format("ERROR 2 - GetAllUsers_And_Groups {0}", result.Path & " --- " & ex.ToString))

                    End Try

                    userEntry.Close()
                Next
            End If
            Entry.Close()

        Catch ex As Exception
            WriteToEventLog(String.Format("ERROR 3 - GetAllUsers_And_Groups {0}", ex.ToString))

        End Try

        ' Return the list of allocated users
        Return users
    End Function

    ''' <summary>
    ''' Provides  the mapping of the extended properties to Active Directory
    ''' </summary>
    Private Function FetchGroupAsUser(ByVal entry As DirectoryEntry) As User
        ' Besides the account name passed to the constructor, it fills only Description,
        ' OurDisplayName, DistinguishedName and Mail. OurDisplayName is the plain group name
        ' without a bracketed mail, so GetUserBysAMAccountName treats it as an account name. Any
        ' error is logged and Nothing returned.
        Try

            WriteToEventLog("FetchGroupAsUser Entry Path: " & entry.Path)

            Dim user As New User(GetProperty(entry, "sAMAccountName"))

            user.Description = GetProperty(entry, "description")

            user.OurDisplayName = GetProperty(entry, "name")
            user.DistinguishedName = GetProperty(entry, "distinguishedName")
            user.Mail = GetProperty(entry, "mail")

            WriteToEventLog("FetchGroupAsUser: " & user.Login)


            Return user
        Catch ex As Exception
            WriteToEventLog("ERROR LINE FetchGroup: " & ex.ToString)
            Return Nothing
        End Try

    End Function


#Region "CS"

    ''' <summary>
    ''' Takes a group DN and keeps the part before its first comma as the filter:
    ''' "CN=Sales,OU=Groups,DC=example,DC=com" searches for "(CN=Sales)". It then returns the
    ''' members' sAMAccountNames as GetGroupMembers does. The RDN goes into the filter unescaped,
    ''' and the search starts at the root entry regardless of Module1.UseOtherLdap. A DN without a
    ''' comma makes Substring throw, which yields an empty list.
    ''' </summary>
    Public Function GetCNGroupMembers(ByVal strGroup As String) As List(Of String)
        Dim list As New List(Of String)
        Try
            Dim searchRoot As DirectoryEntry
            searchRoot = GetDirectoryObject()

            strGroup = strGroup.Substring(0, strGroup.ToLower.IndexOf(","))

            Dim search As New DirectorySearcher(searchRoot, "(" & strGroup & ")")
            search.PageSize = 9000
            Dim results As SearchResultCollection = search.FindAll()
            For Each result As SearchResult In results
                Dim member As String
                For Each member In result.Properties("member")
                    Dim ent As DirectoryEntry = New DirectoryEntry("LDAP://" & member)
                    Dim obj As Object = ent.Properties("sAMAccountName").Value
                    If (obj IsNot Nothing) Then
                        list.Add(obj.ToString())
                    End If
                Next
            Next
        Catch ex As Exception
            Trace.Write(ex.Message)
        End Try
        Return list
    End Function

    ''' <summary>
    ''' Gets the member names through myADcontroller, then resolves each with this object's
    ''' GetUserBysAMAccountName. A name that does not resolve adds Nothing, so the list has one slot
    ''' per member and some slots may be Nothing.
    ''' </summary>
    Public Function GetAllCNUsersToTreeViewNew(ByVal ldap As String) As List(Of User)
        Dim Result As New List(Of User)
        Dim Strings1 As List(Of String)
        Dim MyUser As User

        Strings1 = myADcontroller.GetCNGroupMembers(ldap)
        For t As Integer = 0 To Strings1.Count - 1
            MyUser = GetUserBysAMAccountName(Strings1(t))
            Result.Add(MyUser)
        Next


        Return Result

    End Function

#End Region

    ''' <summary>
    ''' Works like GetGroupMembers, but maps each member through FetchTheUser and keeps those whose
    ''' whenChanged is at or after newerthen. It compares the full timestamp, not just the day as
    ''' GetAllWhenChangedUsers does. Errors are caught per member, per group match and overall, so
    ''' one bad member only skips itself.
    ''' </summary>
    Public Function GetGroupMembersUsers(ByVal newerthen As Date, ByVal strGroup As String) As List(Of User)
        Dim UserList As New List(Of User)
        Try
            Dim list As New List(Of String)
            Dim searchRoot As DirectoryEntry

            If String.IsNullOrEmpty(Module1.UseOtherLdap) Then
                searchRoot = GetDirectoryObject()
            Else
                searchRoot = New DirectoryEntry("LDAP://" & Module1.UseOtherLdap)
                WriteToEventLog(String.Format("GetGroupMembers - LDAP Param: {0}", Module1.UseOtherLdap))
            End If

            Dim search As New DirectorySearcher(searchRoot, "(CN=" & EscapeLdapFilterValue(strGroup) & ")")
            search.PageSize = 9000
            Dim results As SearchResultCollection = search.FindAll()
            For Each result As SearchResult In results
                Try
                    Dim member As String
                    For Each member In result.Properties("member")

                        Try


                            ' In an ADsPath a "/" separates the server from the DN, so a slash
                            ' inside the DN is escaped: "CN=A/B,OU=X" becomes "CN=A\/B,OU=X".
                            Dim ent As DirectoryEntry = New DirectoryEntry("LDAP://" & member.Replace("/", "\/"))
                            Dim obj As Object = ent.Properties("sAMAccountName").Value

                            If (obj IsNot Nothing) Then
                                WriteToEventLog(String.Format("GetGroupMembers - DirectoryItem: {0}", obj.ToString))
                                Dim MyUser = FetchTheUser(ent)
                                If MyUser IsNot Nothing Then
                                    WriteToEventLog(String.Format("GetGroupMembers - User: {0}", MyUser.Login))
                                    If MyUser.whenChanged >= newerthen Then
                                        UserList.Add(MyUser)
                                        WriteToEventLog(String.Format("GetGroupMembers - User added: {0}", MyUser.Login))
                                    Else
                                        WriteToEventLog(String.Format("GetGroupMembers - User NOT added: {0}", MyUser.Login))
                                    End If
                                Else
                                    WriteToEventLog(String.Format("GetGroupMembers - User: {0}", "USER IS NOTHING"))
                                End If
                            End If
                        Catch ex As Exception
                            WriteToEventLog(String.Format("ERROR GetGroupMembers Level 3 - EX: {0}", ex.Message))
                        End Try

                    Next

                Catch ex As Exception
                    WriteToEventLog(String.Format("ERROR GetGroupMembers Level 2 - EX: {0}", ex.Message))
                End Try
            Next
        Catch ex As Exception
            WriteToEventLog(String.Format("ERROR GetGroupMembers Level 1 - EX: {0}", ex.Message))
        End Try


        Return UserList
    End Function
 

    ''' <summary>
    ''' Same search, day truncation and filtering as GetAllWhenChangedUsers.
    ''' </summary>
    Public Function GetAllWhen_ChangedUsers(ByVal newerthen As Date) As List(Of User)

        ' Define the list of users to return
        Dim users As New List(Of User)()

        Dim Entry As DirectoryEntry

        If String.IsNullOrEmpty(Module1.UseOtherLdap) Then
            Entry = GetDirectoryObject()
        Else
            Entry = New DirectoryEntry("LDAP://" & Module1.UseOtherLdap)
            WriteToEventLog(String.Format("GetAllUsers - LDAP Param: {0}", Module1.UseOtherLdap))
        End If


        ' Create an LDAP search for the current root
        Dim search As New DirectorySearcher()

        search.PageSize = 9000
        search.SearchRoot = Entry

        ' Mono's DirectorySearcher has no Sort (NotImplementedException); the order does not matter here.
        Try
            search.Sort.PropertyName = "sn"
            search.Sort.Direction = SortDirection.Ascending
        Catch ex As NotImplementedException
        End Try


        newerthen = DateSerial(newerthen.Year, newerthen.Month, newerthen.Day)

        Dim myNewerThen As String = String.Format("{0:yyyyMMdd}000000.0Z", newerthen)


        ' Find every person with a home MDB that was changed since the given date

        search.Filter = "(&(objectClass=user)(objectCategory=person)(homeMDB=*)(whenchanged>=" & myNewerThen & "))"
        search.SearchScope = SearchScope.Subtree

        ' Perform the search
        Dim searchResults As SearchResultCollection = search.FindAll
        WriteToEventLog(String.Format("GetAllUsers - Found {0} entries. WhenChanged {1}", searchResults.Count, myNewerThen))

        ' If we have results, go through them and fetch the users
        If searchResults.Count > 0 Then
            For Each result As SearchResult In searchResults


                Dim newUser As User = FetchTheUser(result.GetDirectoryEntry())
                Dim addUser As Boolean = CheckForAddUserWithoutExtensionAttribut(newUser)
                If addUser Then
                    users.Add(newUser)
                    WriteToEventLog(String.Format("User {0} added", newUser.Login))
                Else
                    WriteToEventLog(String.Format("User {0} not added", newUser.Login))
                End If
            Next
        End If

        Entry.Close()

        Return users
    End Function

End Class
