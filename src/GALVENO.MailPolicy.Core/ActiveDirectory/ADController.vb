' Wraps directory access for one domain: GetAdController reads the RootDSE of the domain or of a
' given controller for the naming contexts, then takes each computer under the Domain Controllers
' OU whose DNS name resolves and orders them by address nearness, the preferred list and the last
' controller that answered. Binding goes through GetEntry, which tries the authentication types in
' a shared order and moves the one that bound to the front. GetDirectoryEntry and
' GetEntryByContext walk the controller list and move the controller that answered to the front.
' Search and SearchOne run the LDAP queries; on Mono they work with DetachResults, Disconnect and
' ClosingDirectoryEntry to close connections through reflection on private fields. The auth order,
' last successful controller, preferred list, bind-name cache and read counter are shared, so each
' instance in the process sees and changes them.
Imports System.Management
Imports System.Collections.Concurrent
Imports GALVENO.MailPolicy.Core.Logging
Imports System.Net.Sockets

Imports System.IO
Imports System.Security.Cryptography
Imports GALVENO.MailPolicy.Core.EWS
Imports System.Net.Mail
Imports ServiceStack.Text
Imports System.Text.RegularExpressions
Imports ServiceStack.ServiceClient.Web

Namespace ActiveDirectory
    ''' <summary>
    ''' AD controller reads information from RootDSE on initialization and then contains all the methods to work with AD
    ''' </summary>
    <Serializable()>
    <Runtime.Serialization.DataContract>
    Public Class ADController
        Inherits ADObject

        ''' <summary>
        ''' Logger
        ''' </summary>
        Private Shared Log As ILogger = LogManager.GetLogger("ADController")

#Region "Private variables"

        ''' <summary>
        ''' Naming contexts read from RootDSE: GetEntryByContext binds the default and configuration
        ''' contexts, and Domain and RootDomain turn them back into dotted names.
        ''' </summary>
        Private _configurationNamingContext As String = String.Empty
        Private _defaultNamingContext As String = String.Empty
        Private _rootDomainNamingContext As String = String.Empty

        ''' <summary>
        ''' Controller host names in the order lookups try them; element 0 is the default server for
        ''' paths, and ChangeControllerOrder moves whichever controller last answered to the front.
        ''' </summary>
        Private _domainControllers() As String
        ''' <summary>
        ''' Maps each controller DNS name that resolved to its host entry;
        ''' GetControllersSortedByNearest builds the controller list from these keys, so a name that
        ''' did not resolve never reaches it.
        ''' </summary>
        Private _domainControllersIp As Dictionary(Of String, Net.IPHostEntry)

        ''' <summary>
        ''' Credentials reused for each later bind made by the instance GetEntry and by Clone.
        ''' </summary>
        Private _domain As String
        Private _userName As String
        Private _password As String

        ''' <summary>
        ''' AD Cache for mail recipients
        ''' </summary>
        Private _adCache As ADCache = Nothing

        ''' <summary>
        ''' Hex text of the MD5 hash of this assembly's file, computed once in the shared
        ''' constructor.
        ''' </summary>
        Private Shared ReadOnly _md5 As String

        Private _useGlobalCatalog As Boolean = False

        ''' <summary>
        ''' Counts, across the whole process, the entries opened from search results through
        ''' GetDirectoryEntryFromSearchResult.
        ''' </summary>
        Public Shared AdReadCounter As Int64 = 0
        ''' <summary>
        ''' Shared by all instances: a newly built controller moves this name to its front when its
        ''' own list contains it, and ChangeControllerOrder sets it whenever it reorders a list.
        ''' </summary>
        Public Shared LastSharedSuccessController As String = String.Empty

        ''' <summary>
        ''' The whole assembly file is streamed through ComputeHash before Hash is read; each byte
        ''' is then written with the "X1" format, uppercase hex at minimum width, so 0x0A gives "A"
        ''' and 0xFF gives "FF".
        ''' </summary>
        Shared Sub New()
            Dim md5Service As MD5CryptoServiceProvider = New MD5CryptoServiceProvider
            Dim md5Active As Byte()
            Using fileStream As FileStream = File.OpenRead(GetType(ADController).Assembly.Location)
                md5Service.ComputeHash(fileStream)
            End Using
            md5Active = md5Service.Hash
            Dim sb As New System.Text.StringBuilder
            For Each b As Byte In md5Active
                sb.Append(String.Format("{0:X1}", b))
            Next
            _md5 = sb.ToString()
        End Sub

        ''' <summary>
        ''' Use global catalog - works with port 3268 instead of 389
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property UseGlobalCatalog As Boolean
            Get
                Return _useGlobalCatalog
            End Get
            Set(ByVal value As Boolean)
                _useGlobalCatalog = value
            End Set
        End Property

        ''' <summary>
        ''' Returns the internal array itself, in the current try order.
        ''' </summary>
        Public ReadOnly Property DomainControllers As String()
            Get
                Return _domainControllers
            End Get
        End Property

        ''' <summary>
        ''' The same value for every instance, fixed when the type is first used.
        ''' </summary>
        Public Shared ReadOnly Property MD5 As String
            Get
                Return _md5
            End Get
        End Property

        ''' <summary>
        ''' Authentication types tried by both GetEntry overloads, in this order at first;
        ''' ChangeAuthTypeOrder rewrites this shared array so the type that last bound is tried
        ''' first by every instance from then on.
        ''' </summary>
        Private Shared AuthTypes() As Tuple(Of String, DirectoryServices.AuthenticationTypes) = {New Tuple(Of String, DirectoryServices.AuthenticationTypes)("KERBEROS", DirectoryServices.AuthenticationTypes.Sealing Or DirectoryServices.AuthenticationTypes.Secure), New Tuple(Of String, DirectoryServices.AuthenticationTypes)("SECURE", DirectoryServices.AuthenticationTypes.Secure), New Tuple(Of String, DirectoryServices.AuthenticationTypes)("ENCRYPTION", DirectoryServices.AuthenticationTypes.Encryption)
            }
        ''' <summary>
        ''' Call counter for TestThrow, kept between 0 and 4 by the modulo.
        ''' </summary>
        Private Shared callsCount As Integer = 0

        Public UseAlternativePaths As Boolean = True

        ''' <summary>
        ''' When SetPrimaryController has set this, GetDirectoryEntry binds to this server alone
        ''' instead of walking the controller list.
        ''' </summary>
        Private _originatingServer As String = String.Empty

        ''' <summary>
        ''' Shared host names or "*" patterns checked by IsPreferredController; while it is empty
        ''' every controller counts as preferred.
        ''' </summary>
        Public Shared PreferredControllers As New List(Of String)

        ''' <summary>
        ''' True when the Mono runtime type can be found; it switches RootDse, the bind-name lookup
        ''' and the connection-closing paths.
        ''' </summary>
        Friend Shared ReadOnly OnMono As Boolean = Type.GetType("Mono.Runtime") IsNot Nothing

        ''' <summary>
        ''' Mono's DirectoryEntry sends "RootDSE" to the server as a search base, which LDAP servers
        ''' reject; there the root DSE is read through the empty DN.
        ''' </summary>
        Public Shared ReadOnly RootDse As String = If(OnMono, "", "RootDSE")
#End Region

        ''' <summary>
        ''' Get instance of ADController from AD using RootDSE
        ''' </summary>
        ''' <param name="domain">AD Domain name</param>
        ''' <param name="userName">AD user name</param>
        ''' <param name="password">password for user</param>
        ''' <returns>ADController</returns>
        Public Shared Function GetAdController(ByVal domain As String, ByVal userName As String, ByVal password As String, ByVal adCache As ADCache) As ADController
            ' Uses the domain name itself as the server for the RootDSE bind, so name resolution
            ' decides which controller answers; any bind or lookup failure reaches the caller.
            Dim controller As New ADController
            controller.ADCache = adCache

            controller._domain = domain
            controller._userName = userName
            controller._password = password

            Using rootDSEObject As DirectoryServices.DirectoryEntry = GetEntry(String.Format("LDAP://{0}/{1}", domain, RootDse), domain, userName, password)
                ' RefreshCache loads the RootDSE attributes before UpdateRootDSEValues reads them.
                ' UpdateRootDSEValues must fill the naming contexts and controller list before
                ' Init, because Init binds the default naming context through that list.
                rootDSEObject.RefreshCache()
                controller.UpdateRootDSEValues(rootDSEObject)
            End Using

            controller.Init()

            Return controller

        End Function


        ''' <summary>
        ''' Turns a dotted domain into lowercase dc= components and drops empty segments:
        ''' "sales.corp." gives "dc=sales,dc=corp".
        ''' </summary>
        Public Shared Function GetAdDomainString(domain As String) As String
            Return String.Join(",", domain.Split(New String() {"."}, StringSplitOptions.RemoveEmptyEntries).Select(Function(f) "dc=" & f).ToArray)
        End Function

        Public Shared Function GetAdController(ByVal domain As String, ByVal userName As String, ByVal password As String, ByVal adCache As ADCache, ByVal domainControllers As String()) As ADController
            Dim controller As New ADController
            controller.ADCache = adCache

            controller._domain = domain
            controller._userName = userName
            controller._password = password

            ' The caller's list, duplicates included, stays in the field while UpdateRootDSEValues
            ' runs, so its first element can serve as the server when the instance GetEntry has to
            ' insert one; UpdateRootDSEValues then replaces it with the discovered list.
            controller._domainControllers = domainControllers.ToArray()
            domainControllers = domainControllers.Distinct.ToArray()

            Dim connected As Boolean = False
            Dim loginErrors As New List(Of Exception)

            ' Tries the distinct controllers in the caller's order and stops at the first one
            ' where both the RootDSE read and controller discovery succeed; an exception from
            ' either is recorded and the next controller is tried.
            For Each dn As String In domainControllers
                Try
                    Using rootDSEObject As DirectoryServices.DirectoryEntry = GetEntry(String.Format("LDAP://{0}/{1}", dn, RootDse), domain, userName, password)
                        rootDSEObject.RefreshCache()
                        controller.UpdateRootDSEValues(rootDSEObject)
                    End Using
                    connected = True
                Catch ex As Exception
                    loginErrors.Add(ex)
                    Continue For
                End Try

                Exit For
            Next

            ' Every attempt failed: the message lists each controller tried and each error
            ' message, in the same order.
            If Not connected Then
                Throw New ActiveDirectoryException(String.Format("Failed to login to controlers {0}. Errors: {1}", String.Join(", ", domainControllers), String.Join(", ", loginErrors.Select(Function(f) f.Message))))
            End If
            controller.Init()

            Return controller
        End Function

        ''' <summary>
        ''' Loads this object's own directory data from the root of the default naming context
        ''' through the base Fetch, then disposes that entry.
        ''' </summary>
        Private Sub Init()
            Using dirEntry As DirectoryServices.DirectoryEntry = GetDomainRootDirectoryObject()
                Fetch(dirEntry)
            End Using
        End Sub

        Private Function CompareAddressV4(source As System.Net.IPHostEntry, destination As System.Net.IPHostEntry) As Int32
            Dim ret As Integer = -1

            Dim lstSource As String() = source.AddressList.Where(Function(f) f.AddressFamily = AddressFamily.InterNetwork).Select(Function(f) f.ToString).ToArray
            Dim lstDestination As String() = destination.AddressList.Where(Function(f) f.AddressFamily = AddressFamily.InterNetwork).Select(Function(f) f.ToString).ToArray

            For Each sourceItem As String In lstSource
                For Each destinationItem As String In lstDestination
                    Dim vMax As Integer = -1
                    For I As Integer = 1 To Math.Min(sourceItem.Length, destinationItem.Length)
                        If sourceItem.Chars(I - 1) <> destinationItem.Chars(I - 1) Then Exit For
                        vMax = I
                    Next
                    ret = Math.Max(ret, vMax)
                Next
            Next

            Return ret
        End Function

        ''' <summary>
        ''' The same textual prefix score as CompareAddressV4, taken over IPv6 addresses alone.
        ''' </summary>
        Private Function CompareAddressV6(source As System.Net.IPHostEntry, destination As System.Net.IPHostEntry) As Int32
            Dim ret As Integer = -1

            Dim lstSource As String() = source.AddressList.Where(Function(f) f.AddressFamily = AddressFamily.InterNetworkV6).Select(Function(f) f.ToString).ToArray
            Dim lstDestination As String() = destination.AddressList.Where(Function(f) f.AddressFamily = AddressFamily.InterNetworkV6).Select(Function(f) f.ToString).ToArray

            For Each sourceItem As String In lstSource
                For Each destinationItem As String In lstDestination
                    Dim vMax As Integer = -1
                    For I As Integer = 1 To Math.Min(sourceItem.Length, destinationItem.Length)
                        If sourceItem.Chars(I - 1) <> destinationItem.Chars(I - 1) Then Exit For
                        vMax = I
                    Next
                    ret = Math.Max(ret, vMax)
                Next
            Next

            Return ret
        End Function

        ''' <summary>
        ''' Orders the resolved controller names by descending IPv4 prefix score against this host's
        ''' addresses. When no controller scores at least 0 on IPv4, the IPv6 score decides instead.
        ''' An empty map yields an empty array, and UpdateRootDSEValues then throws.
        ''' </summary>
        Private Function GetControllersSortedByNearest() As String()
            If _domainControllersIp.Any() = False Then Return {}

            ' The local host entry is resolved on each call; a DNS failure here escapes from
            ' UpdateRootDSEValues.
            Dim localIp As Net.IPHostEntry = Net.Dns.GetHostEntry(Net.Dns.GetHostName())

            If _domainControllersIp.Any(Function(f) CompareAddressV4(localIp, f.Value) >= 0) Then
                Return (From item As KeyValuePair(Of String, Net.IPHostEntry) In _domainControllersIp.ToList() Order By CompareAddressV4(localIp, item.Value) Descending).ToDictionary(Function(f) f.Key, Function(f) f.Value).Select(Function(f) f.Key).ToArray()
            Else
                Return (From item As KeyValuePair(Of String, Net.IPHostEntry) In _domainControllersIp.ToList() Order By CompareAddressV6(localIp, item.Value) Descending).ToDictionary(Function(f) f.Key, Function(f) f.Value).Select(Function(f) f.Key).ToArray()
            End If

        End Function

        ''' <summary>
        ''' Reads the three naming contexts from the RootDSE entry, then rebuilds the controller
        ''' list from scratch. Each of these attributes must be present, because element 0 is read
        ''' directly.
        ''' </summary>
        Private Sub UpdateRootDSEValues(ByVal rootDseEntry As DirectoryServices.DirectoryEntry)
            Log.Debug("Updating RootDSE")

            _configurationNamingContext = rootDseEntry.Properties("configurationNamingContext")(0).ToString
            _defaultNamingContext = rootDseEntry.Properties("defaultNamingContext")(0).ToString
            _rootDomainNamingContext = rootDseEntry.Properties("rootDomainNamingContext")(0).ToString

            Log.Debug("configurationNamingContext: {0}", _configurationNamingContext)
            Log.Debug("defaultNamingContext: {0}", _defaultNamingContext)
            Log.Debug("rootDomainNamingContext: {0}", _rootDomainNamingContext)
            Dim dnsHostName As String = (From item As Object In rootDseEntry.Properties("dnsHostName") Select s = item.ToString).First()

            Dim lstControllers As New List(Of String) 'host name list
            _domainControllersIp = New Dictionary(Of String, Net.IPHostEntry)

            ' The path names no server: when it fails to parse as a Uri, the instance GetEntry
            ' inserts the first known controller, or the domain name when no controller is known
            ' yet.
            Using oudc As DirectoryServices.DirectoryEntry = GetEntry(String.Format("LDAP://OU=Domain Controllers,{0}", _defaultNamingContext))
                Using searchResult As DirectoryServices.SearchResultCollection = Search(oudc, "(&(objectClass=computer))", DirectoryServices.SearchScope.Subtree)
                    ' Each computer object under the Domain Controllers OU is a candidate, and
                    ' each of its dnsHostName values is resolved. A name that fails to resolve is
                    ' logged and left out, and the rest of the refresh goes on.
                    For Each dc As DirectoryServices.SearchResult In searchResult
                        Using dcObj As DirectoryServices.DirectoryEntry = GetDirectoryEntryFromSearchResult(dc)

                            For Each dns As String In (From item As Object In dcObj.Properties("dnsHostName") Select s = item.ToString)
                                Try
                                    Dim ip As Net.IPHostEntry = Net.Dns.GetHostEntry(dns)
                                    ' A controller name seen twice keeps its latest resolution,
                                    ' with no duplicate-key error.
                                    If _domainControllersIp.ContainsKey(dns) Then
                                        _domainControllersIp(dns) = ip
                                    Else
                                        _domainControllersIp.Add(dns, ip)
                                    End If
                                    Log.Debug("Resolving DNS OK: {0} : {1}", dns, String.Join("; ", _domainControllersIp(dns).AddressList.Select(Function(f) f.ToString).ToArray()))
                                    lstControllers.Add(dns)
                                Catch ex As Exception
                                    Log.Warn(ex, "Resolving DNS FAILED: {0}", dns)
                                End Try
                            Next

                        End Using
                    Next
                End Using
            End Using

            _domainControllers = GetControllersSortedByNearest()

            ' When at least one discovered controller matches the preferred list, all others are
            ' dropped; when none matches, the full list is kept.
            If PreferredControllers.Any Then
                If _domainControllers.Any(Function(f) IsPreferredController(f)) Then
                    _domainControllers = _domainControllers.Where(Function(f) IsPreferredController(f)).ToArray()
                End If
            End If

            ' Puts preferred controllers ahead of the rest and keeps the nearness order inside
            ' each group; with an empty PreferredControllers list every name counts as preferred
            ' and the order does not change.
            _domainControllers = _domainControllers.Where(Function(f) IsPreferredController(f)).Concat(_domainControllers.Where(Function(f) Not IsPreferredController(f))).ToArray()

            ' Also reached when no controller name resolved in DNS.
            If Not _domainControllers.Any Then Throw New Exception(String.Format("Failed to find any DNS name for domain in rootdse {0}", _defaultNamingContext))

            ' A controller that answered for an earlier instance is tried first here too, when
            ' this domain lists it.
            If Not String.IsNullOrEmpty(LastSharedSuccessController) Then
                If _domainControllers.Contains(LastSharedSuccessController, StringComparer.InvariantCultureIgnoreCase) Then
                    ChangeControllerOrder(LastSharedSuccessController)
                End If
            End If

            Log.Debug("Domain {0} information:", Domain)
            Log.Debug("ConfigurationNamingContext:{0}", _configurationNamingContext)
            Log.Debug("DefaultNamingContext:{0}", _defaultNamingContext)
            Log.Debug("RootDomainNamingContext:{0}", _rootDomainNamingContext)
            Log.Debug("Domain controller list:{0}", String.Join("; ", _domainControllers))

        End Sub

        ''' <summary>
        ''' Each entry built from a search result passes through here, so AdReadCounter counts it.
        ''' </summary>
        Private Shared Function GetDirectoryEntryFromSearchResult(ByVal sr As DirectoryServices.SearchResult) As DirectoryServices.DirectoryEntry
            AdReadCounter += 1
            Return sr.GetDirectoryEntry()
        End Function

        ''' <summary>
        ''' Private: instances come from GetAdController, which fills the credentials, contexts and
        ''' controller list before use.
        ''' </summary>
        Private Sub New()

        End Sub

        ''' <summary>
        ''' Builds a new controller from the same credentials and cache and tries the controllers in
        ''' their current order; in the copy, UseGlobalCatalog, UseCacheOnly and any server set by
        ''' SetPrimaryController start at their defaults.
        ''' </summary>
        Public Function Clone() As ADController
            Return GetAdController(Me.Domain, _userName, _password, _adCache, _domainControllers)
        End Function

        <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Usage", "CA2214:DoNotCallOverridableMethodsInConstructors")>
        Public Overloads Overrides Sub Fetch(de As DirectoryServices.DirectoryEntry, cache As ADCache, objectId As System.Guid)
            ' Passes the load on to the base class unchanged.
            MyBase.Fetch(de, cache, objectId)
        End Sub

        ''' <summary>
        ''' Cache consulted by GetObjectByEmail and handed to the object factories.
        ''' </summary>
        Public Property ADCache() As ADCache
            Get
                Return _adCache
            End Get
            Set(ByVal Value As ADCache)
                _adCache = Value
            End Set
        End Property

        Public ReadOnly Property Domain() As String
            Get
                Return DistinguishedToInternetDomainName(_defaultNamingContext)
            End Get
        End Property


        Public ReadOnly Property RootDomain() As String
            Get
                Return DistinguishedToInternetDomainName(_rootDomainNamingContext)
            End Get
        End Property

        ''' <summary>
        ''' Keeps only the DC components, in order, joined with dots: "CN=Users,DC=sales,DC=corp"
        ''' gives "sales.corp", and a name with no DC part gives an empty string. The text is split
        ''' on every comma, escaped or not, and each part must contain "=".
        ''' </summary>
        Public Shared Function DistinguishedToInternetDomainName(ByVal distinguishedName As String) As String
            Dim fqdn As String = String.Empty
            For Each parth As String In distinguishedName.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)
                Dim key As String = parth.Substring(0, parth.IndexOf("=")).Trim()
                Dim value As String = parth.Substring(parth.IndexOf("=") + 1).Trim()
                If String.Compare(key, "dc", True) = 0 Then
                    If Not String.IsNullOrEmpty(fqdn) Then
                        fqdn += "."
                    End If
                    fqdn += value
                End If
            Next

            Return fqdn
        End Function

        ''' <summary>
        ''' Discover list of Exchange servers in the domain configuration container
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetDomainExchangeServers() As List(Of ADExchangeServer)
            ' Searches the whole configuration naming context for objects of class
            ' msExchExchangeServer and builds each through ADExchangeServer.GetExchangeServer with
            ' this controller's cache; each entry and the result collection are disposed before
            ' the list is returned.
            Dim exchangeServers As New List(Of ADExchangeServer)
            Log.Trace("Getting list of domain Exchange Servers")
            Using configDirectoryObject As DirectoryServices.DirectoryEntry = Me.GetConfigurationDirectoryObject()
                Dim sql = "(objectClass=msExchExchangeServer)"
                Using searchResult As DirectoryServices.SearchResultCollection = Search(configDirectoryObject, sql, DirectoryServices.SearchScope.Subtree)
                    For Each sr As DirectoryServices.SearchResult In searchResult
                        Using de As DirectoryServices.DirectoryEntry = GetDirectoryEntryFromSearchResult(sr)
                            exchangeServers.Add(ADExchangeServer.GetExchangeServer(de, Me.ADCache, de.GetObjectGuid()))
                        End Using
                    Next
                End Using
            End Using
            ' Each server found is logged at trace level after the directory handles are closed.
            exchangeServers.ForEach(Sub(f)
                                        Log.Trace("{0};{1};{2}", f.Name, f.DisplayName, f.DistinguishedName)
                                    End Sub)
            Return exchangeServers

        End Function


        Public Function GetDirectoryEntry(ByVal adObject As ADObject) As DirectoryServices.DirectoryEntry
            Return GetDirectoryEntry(adObject.DistinguishedName)
        End Function


        ''' <summary>
        ''' Moves the given controller to the front and keeps the rest in their order, so [a, b, c]
        ''' with c gives [c, a, b]; a name not yet in the list is added at the front. The comparison
        ''' is case-sensitive, element 0 is read so the list must not be empty, and the shared
        ''' LastSharedSuccessController changes only when the order changes.
        ''' </summary>
        Private Sub ChangeControllerOrder(ByVal lastSuccessController As String)
            If Not String.IsNullOrEmpty(lastSuccessController) Then
                If Not _domainControllers(0) = lastSuccessController Then
                    Dim lst As New List(Of String)
                    lst.Add(lastSuccessController)
                    lst.AddRange(_domainControllers.Where(Function(f) Not f = lastSuccessController))

                    _domainControllers = lst.ToArray

                    Log.Trace("Controller '{0}' is set as last succesful controller", lastSuccessController)
                    LastSharedSuccessController = lastSuccessController
                End If
            End If
        End Sub

        ''' <summary>
        ''' Moves the auth type that just bound to the front of the shared array. OrderBy is stable,
        ''' so with KERBEROS, SECURE, ENCRYPTION and a SECURE success the new order is SECURE,
        ''' KERBEROS, ENCRYPTION.
        ''' </summary>
        Private Shared Sub ChangeAuthTypeOrder(ByVal authType As String)
            If Not AuthTypes(0).Item1 = authType Then
                AuthTypes = AuthTypes.OrderBy(Function(f) If(f.Item1 = authType, 0, 1)).ToArray()
                Log.Debug(String.Format("Auth type set to:{0}", AuthTypes(0).Item1))
            End If
        End Sub

        ''' <summary>
        ''' Throws on every fifth call in the process: callsCount cycles 1, 2, 3, 4, 0, and 0 throws
        ''' with the data in the message.
        ''' </summary>
        Public Shared Sub TestThrow(ByVal data As Object)
            callsCount = (callsCount + 1) Mod 5
            If callsCount = 0 Then
                Throw New ActiveDirectoryException("TEST ERROR " & String.Format("{0}", data))
            End If
        End Sub

        ''' <summary>
        ''' Get directory entry
        '''  Checks access with different authentication types and selects the most secured successful type
        '''  For later use an auth type is replaced in an array and made first for a faster work
        ''' </summary>
        ''' <param name="path">ldap or exchange directory path</param>
        ''' <param name="domain">admin domain name</param>
        ''' <param name="userName">admin user name</param>
        ''' <param name="password">admin password</param>
        ''' <returns></returns>
        Public Shared Function GetEntry(ByVal path As String, ByVal domain As String, ByVal userName As String, ByVal password As String) As DirectoryServices.DirectoryEntry

            ' Each auth type is tried in the shared order; RefreshCache forces the bind, so a
            ' failure shows up here and not on first use of the entry.
            For Each auth As Tuple(Of String, DirectoryServices.AuthenticationTypes) In AuthTypes
                Try
                    Using stw As New Stopwatcher(Sub(m)
                                                     Log.Debug("GetEntry (pdup): Read: {0:0.00}s; Path:'{1}'", m.Elapsed.TotalSeconds, path)
                                                 End Sub)
                        Dim root As New ClosingDirectoryEntry(path, BindName(domain, userName), password, auth.Item2)
                        root.RefreshCache()
                        ChangeAuthTypeOrder(auth.Item1)
                        ' The bound entry passes to the caller, which must dispose it; only the
                        ' Stopwatcher is disposed here.
                        Return root
                    End Using
                Catch ex As DirectoryServices.DirectoryServicesCOMException
                    ' An error code listed in ErrorsSkip is rethrown at once, and no other auth
                    ' type is tried. Any other failure is logged and, unless this was the last
                    ' type in the array, followed by a half-second pause and the next type.
                    If ErrorsSkip.Contains(ex.ErrorCode) Then Throw
                    Log.Error(ex, String.Format("Failed to login {0} with username:{1} authtype:{2}", path, userName, auth.Item1))
                    If auth.Item1 = AuthTypes.Last.Item1 Then
                        Throw
                    End If
                    Threading.Thread.Sleep(500)
                Catch ex As Exception
                    Log.Error(ex, String.Format("Failed to login {0} with username:{1} authtype:{2}", path, userName, auth.Item1))
                    If auth.Item1 = AuthTypes.Last.Item1 Then
                        Throw
                    End If
                    Threading.Thread.Sleep(500)
                End Try
            Next
            Throw New ActiveDirectoryException("Failed to get entry " & path)
        End Function
        ''' <summary>
        ''' Error codes to ignore errors in Directory Service calls
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared ErrorsSkip As Integer() = {-2147023570, -2147016656}

        ''' <summary>
        ''' A user given as a distinguished name binds as it is: LDAP servers other than AD (such as
        ''' the slapd stand-in) take no DOMAIN\user names. On Mono an account name is first looked up
        ''' anonymously for its distinguished name, once per process; AD, which refuses that search,
        ''' takes DOMAIN\user.
        ''' </summary>
        Private Shared Function BindName(ByVal domain As String, ByVal userName As String) As String
            ' A null user name, or one already containing "=" as a distinguished name does, is
            ' passed through unchanged.
            If userName Is Nothing OrElse userName.Contains("=") Then Return userName
            Dim ntName As String = domain & "\" & userName
            Dim dn As String = Nothing
            If Not OnMono OrElse BindNames.TryGetValue(ntName, dn) Then Return If(dn, ntName)
            Try
                ' Anonymous subtree search from the domain's dc= base, answered by whatever server
                ' the domain name resolves to.
                Using root As New ClosingDirectoryEntry(String.Format("LDAP://{0}/{1}", domain, GetAdDomainString(domain)), Nothing, Nothing, DirectoryServices.AuthenticationTypes.Anonymous)
                    Dim sr As DirectoryServices.SearchResult = SearchOne(root, "(sAMAccountName=" & EscapeLdapFilterValue(userName) & ")", DirectoryServices.SearchScope.Subtree)
                    If sr IsNot Nothing Then
                        dn = CStr(sr.Properties("distinguishedName")(0))
                        ' Only found names are cached; after a miss or an error nothing is stored,
                        ' so the lookup runs again on the next bind.
                        BindNames(ntName) = dn
                        Return dn
                    End If
                End Using
            Catch ex As Exception
                Log.Debug(ex, "No distinguished name found for {0}", userName)
            End Try
            Return ntName
        End Function

        Private Shared ReadOnly BindNames As New ConcurrentDictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)


        Private Function GetEntry(ByVal path As String) As DirectoryServices.DirectoryEntry
            ' for external proxy we need to replace path to first DC name
            Try
                ' The only test here is whether the Uri constructor throws; a parse failure sends
                ' the path to the rewrite below.
                Dim ldapUrl As New Uri(path)
                Call String.IsNullOrEmpty(ldapUrl.Host)
            Catch ex As Exception
                ' Before any controller is known the domain name serves as the server: Mono has no
                ' serverless binding.
                If path.StartsWith("ldap://", StringComparison.InvariantCultureIgnoreCase) Then
                    path = String.Format("LDAP://{0}/{1}", If(_domainControllers IsNot Nothing AndAlso _domainControllers.Any, _domainControllers(0), _domain), path.Substring(7))
                End If
            End Try
            ' The same auth-type rotation and ErrorsSkip rule as the shared GetEntry, using this
            ' instance's domain, user and password.
            For Each auth As Tuple(Of String, DirectoryServices.AuthenticationTypes) In AuthTypes
                Try
                    Using stw As New Stopwatcher(Sub(m)
                                                     Log.Debug("GetEntry (path): Read: {0:0.00}s; Path:'{1}'", m.Elapsed.TotalSeconds, path)
                                                 End Sub)
                        Dim root As New ClosingDirectoryEntry(path, BindName(Me._domain, Me._userName), Me._password, auth.Item2)
                        root.RefreshCache()
                        ChangeAuthTypeOrder(auth.Item1)
                        Return root
                    End Using
                Catch ex As DirectoryServices.DirectoryServicesCOMException
                    If ErrorsSkip.Contains(ex.ErrorCode) Then Throw
                    Log.Error(ex, String.Format("Failed to login {0} with username:{1} authtype:{2}", path, Me._userName, auth.Item1))
                    If auth.Item1 = AuthTypes.Last.Item1 Then
                        Throw
                    End If
                    Threading.Thread.Sleep(500)
                Catch ex As Exception
                    Log.Error(ex, String.Format("Failed to login {0} with username:{1} authtype:{2}", path, Me._userName, auth.Item1))
                    If auth.Item1 = AuthTypes.Last.Item1 Then
                        Throw
                    End If
                    Threading.Thread.Sleep(500)
                End Try
            Next
            Throw New ActiveDirectoryException("Failed to get entry " & path)
        End Function


        Public Shared Function GetPathByDistinguishedName(ByVal controller As String, ByVal distinguishedName As String, Optional ByVal useGlobalCatalog As Boolean = False) As String
            If useGlobalCatalog Then
                Return String.Format("LDAP://{0}:3268/{1}", controller, distinguishedName.Replace("/", "\/"))
            End If
            Return String.Format("LDAP://{0}/{1}", controller, distinguishedName.Replace("/", "\/"))
        End Function

        ''' <summary>
        ''' Get ldap path by distinguished name
        ''' </summary>
        ''' <param name="distinguishedName">LDAP distinguishedName ('CN=user1,OU=user,DC=domain,DC=com</param>
        ''' <returns>path for DirectoryEntry</returns>
        Public Function GetPathByDistinguishedName(ByVal distinguishedName As String, Optional ByVal useGlobalCatalog As Boolean = False) As String
            ' Addresses the first controller in the current order, with no failover to the others.
            Return GetPathByDistinguishedName(_domainControllers(0), distinguishedName, useGlobalCatalog)
        End Function

        ''' <summary>
        ''' Tries the pinned originating server alone when one is set, or else each controller in
        ''' order; the first one that binds moves to the front for later calls. Each failure moves
        ''' on to the next controller, and the last error is rethrown after the final one. A COM
        ''' error with an ErrorsSkip code is logged as a possibly moved object, while other COM
        ''' errors go unlogged.
        ''' </summary>
        Public Function GetDirectoryEntry(ByVal distinguishedName As String) As DirectoryServices.DirectoryEntry

            Dim lastError As Exception = Nothing
            For Each controller As String In If(String.IsNullOrEmpty(_originatingServer), _domainControllers, {_originatingServer})
                Dim path As String = GetPathByDistinguishedName(controller, distinguishedName, UseGlobalCatalog)
                Try
                    Log.Debug(String.Format("GetDirectoryEntry {0} from {1}", path, controller))
                    Dim root As DirectoryServices.DirectoryEntry = GetEntry(path)
                    ChangeControllerOrder(controller)
                    Return root
                Catch ex As DirectoryServices.DirectoryServicesCOMException
                    lastError = ex
                    If ErrorsSkip.Contains(ex.ErrorCode) Then
                        Log.Debug(ex, "Possibly object moved. {0}. Path:{1}", distinguishedName, path)
                    End If
                    Continue For
                Catch ex As Exception
                    lastError = ex
                    Log.Debug(ex, "Error on get AD object on path {0}. Switch to next controller if possible", path)
                    Continue For
                End Try
            Next
            Throw lastError
        End Function


        ''' <summary>
        ''' Binds the path as given, with no controller failover beyond the server insertion done by
        ''' GetEntry; a failure is wrapped in ActiveDirectoryException that carries the path and the
        ''' inner error.
        ''' </summary>
        Public Function GetDirectoryEntryByPath(ByVal path As String) As DirectoryServices.DirectoryEntry
            Try
                Log.Debug(String.Format("GetDirectoryEntryByPath {0}", path))
                Return GetEntry(path)
            Catch ex As Exception
                Throw New ActiveDirectoryException("Failed to get AD object on path " & path & " " & ex.Message, ex)
            End Try
        End Function


        ''' <summary>
        ''' Get object in Configuration or Domain naming context by name
        ''' </summary>
        ''' <param name="context">Connection context name</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function GetEntryByContext(ByVal context As String) As DirectoryServices.DirectoryEntry
            Dim lastError As Exception = Nothing
            For Each controller As String In _domainControllers
                Dim path As String = If(UseGlobalCatalog, String.Format("LDAP://{0}:3268/{1}", controller, context), String.Format("LDAP://{0}/{1}", controller, context))
                Try
                    Log.Debug(String.Format("GetEntryByContext: {0} from {1}", path, controller))
                    Dim root As DirectoryServices.DirectoryEntry = GetEntry(path)
                    ChangeControllerOrder(controller)
                    Return root
                Catch ex As Exception
                    lastError = ex
                    Continue For
                End Try
            Next
            Throw lastError
        End Function


        ''' <summary>
        ''' Get root folder of naming domain context
        ''' </summary>
        ''' <returns>DirectoryEntry object</returns>
        ''' <remarks></remarks>
        Private Function GetDomainRootDirectoryObject() As DirectoryServices.DirectoryEntry
            Return GetEntryByContext(_defaultNamingContext)
        End Function

        Private Function GetConfigurationDirectoryObject() As DirectoryServices.DirectoryEntry
            Return GetEntryByContext(_configurationNamingContext)
        End Function


        ''' <summary>
        ''' Returns 15 strings. For an ADUser, slot i holds xData(i + 1), so xData indices 1 to 15
        ''' fill slots 0 to 14; any other object gets 15 empty strings.
        ''' </summary>
        Public Function GetExchangeExtensionAttributes(ByVal obj As ADObject) As String()
            Dim result(14) As String
            For i As Integer = 0 To 14
                result(i) = String.Empty
            Next
            If TypeOf (obj) Is ADUser Then
                With DirectCast(obj, ADUser)
                    For i As Integer = 0 To 14
                        result(i) = .xData(i + 1)
                    Next
                End With
            End If
            Return result
        End Function


        ''' <summary>
        ''' Get list of AD objects
        ''' </summary>
        ''' <param name="searchRoot"></param>
        ''' <param name="filter"></param>
        ''' <param name="searchScope"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function SearchADObjects(ByVal searchRoot As DirectoryServices.DirectoryEntry, ByVal filter As String, ByVal searchScope As DirectoryServices.SearchScope) As List(Of ADObject)
            ' Each result is opened, turned into an ADObject through ADObject.GetObject and
            ' disposed, and the collection is disposed before the list is returned.
            Dim adObjectsList As New List(Of ADObject)
            Using sr As DirectoryServices.SearchResultCollection = Search(searchRoot, filter, searchScope)
                For Each srItem As DirectoryServices.SearchResult In sr
                    Using de As DirectoryServices.DirectoryEntry = GetDirectoryEntryFromSearchResult(srItem)
                        adObjectsList.Add(ADObject.GetObject(de))
                    End Using
                Next
            End Using
            Return adObjectsList
        End Function

        ''' <summary>
        ''' Turns any connection error into False.
        ''' </summary>
        Public Function TryTestConnection() As Boolean
            Try
                TestConnection()
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Binds the default and the configuration naming contexts through the controller failover
        ''' and releases them at once; an exception from either means no controller accepted that
        ''' bind.
        ''' </summary>
        Public Sub TestConnection()
            Using dom = Me.GetDomainRootDirectoryObject
            End Using

            Using conf = GetConfigurationDirectoryObject()

            End Using
        End Sub

        ''' <summary>
        ''' PageSize 100 turns on paged retrieval, so with SizeLimit 0 the results are not limited
        ''' to one server page. The caller owns the returned collection and must dispose it. On Mono
        ''' the results are detached from the searcher's connection before return, and on failure
        ''' that connection is closed before the rethrow.
        ''' </summary>
        Public Shared Function Search(ByVal searchRoot As DirectoryServices.DirectoryEntry, ByVal filter As String, ByVal searchScope As DirectoryServices.SearchScope) As DirectoryServices.SearchResultCollection
            Using ds As New DirectoryServices.DirectorySearcher
                Dim sr As DirectoryServices.SearchResultCollection = Nothing
                Try
                    ds.SearchRoot = searchRoot
                    ds.SearchScope = searchScope
                    ds.Filter = filter
                    ds.SizeLimit = 0
                    ds.PageSize = 100
                    Dim sw = Stopwatch.StartNew()
                    sr = ds.FindAll()
                    DetachResults(ds, sr.Cast(Of DirectoryServices.SearchResult)(), searchRoot)
                    Log.Debug("AD search '{0}'; Time:{4:0.00} sec; Found:{3} items; Root: {1}; Scope:{2}", filter, searchRoot.Path, searchScope, sr.Count, sw.Elapsed.TotalSeconds)
                    Return sr
                Catch ex As Exception
                    Log.Debug(ex, "Error on AD search '{0}'. Root: {1}. Scope:{2}", filter, searchRoot.Path, searchScope)
                    If OnMono Then Disconnect(ds, GetType(DirectoryServices.DirectorySearcher))
                    Throw
                End Try
            End Using
        End Function


        ''' <summary>
        ''' Returns Nothing when nothing matches; DetachResults then gets that Nothing and skips it.
        ''' </summary>
        Public Shared Function SearchOne(ByVal searchRoot As DirectoryServices.DirectoryEntry, ByVal filter As String, ByVal searchScope As DirectoryServices.SearchScope) As DirectoryServices.SearchResult
            Using ds As New DirectoryServices.DirectorySearcher
                Try
                    ds.SearchRoot = searchRoot
                    ds.SearchScope = searchScope
                    ds.Filter = filter
                    Dim sw = Stopwatch.StartNew()
                    Dim sr As DirectoryServices.SearchResult = ds.FindOne()
                    DetachResults(ds, {sr}, searchRoot)
                    Log.Debug("AD search '{0}'; Time:{4:0.00} sec; Found:{3}; Root: {1}; Scope:{2}", filter, searchRoot.Path, searchScope, sr IsNot Nothing, sw.Elapsed.TotalSeconds)
                    Return sr
                Catch ex As Exception
                    Log.Debug(ex, "Error on AD search '{0}'. Root: {1}. Scope:{2}", filter, searchRoot.Path, searchScope)
                    If OnMono Then Disconnect(ds, GetType(DirectoryServices.DirectorySearcher))
                    Throw
                End Try
            End Using
        End Function

        ''' <summary>
        ''' Mono's search-result entries share the searcher's connection, which the first of them to be
        ''' disposed closes; there each result gets an entry of its own and the searcher's connection is
        ''' closed here.
        ''' </summary>
        Private Shared Sub DetachResults(ByVal ds As DirectoryServices.DirectorySearcher, ByVal results As IEnumerable(Of DirectoryServices.SearchResult), ByVal searchRoot As DirectoryServices.DirectoryEntry)
            ' Reads the search root's password from a private field, so each replacement entry
            ' binds with the same user, password and auth type as the root; afterwards the
            ' searcher's own connection is closed.
            If Not OnMono Then Return
            Dim password As String = CStr(GetType(DirectoryServices.DirectoryEntry).GetField("_Password", PrivateField).GetValue(searchRoot))
            For Each sr As DirectoryServices.SearchResult In results.Where(Function(f) f IsNot Nothing)
                GetType(DirectoryServices.SearchResult).GetField("_Entry", PrivateField).SetValue(sr, New ClosingDirectoryEntry(sr.GetDirectoryEntry().Path, searchRoot.Username, password, searchRoot.AuthenticationType))
            Next
            Disconnect(ds, GetType(DirectoryServices.DirectorySearcher))
        End Sub

        ''' <summary>
        ''' Flags for the private instance fields read and written by DetachResults and Disconnect.
        ''' </summary>
        Private Const PrivateField As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance

        ''' <summary>
        ''' Closes a Mono connection ahead of Dispose. Novell's Disconnect aborts the connection's reader
        ''' thread, which races with that thread and can crash Mono 6.8; a socket shut down instead ends
        ''' the reader, which then closes the connection itself.
        ''' </summary>
        Private Shared Sub Disconnect(ByVal owner As Object, ByVal ownerType As Type)
            ' Takes the connection from the owner's private _conn field and sets that field to
            ' Nothing before closing, so the owner holds no connection afterwards. Only a
            ' connected connection has its socket shut down, taken from a TcpClient field "socket"
            ' or, when that is absent, a raw "sock" field. These member accesses are late-bound,
            ' and any failure is logged and swallowed.
            Dim field = ownerType.GetField("_conn", PrivateField)
            Dim conn As Object = field.GetValue(owner)
            field.SetValue(owner, Nothing)
            Try
                If conn Is Nothing OrElse Not conn.Connected Then Return
                Dim inner As Object = conn.GetType().GetField("conn", PrivateField).GetValue(conn)
                Dim tcp = TryCast(inner.GetType().GetField("socket", PrivateField).GetValue(inner), Net.Sockets.TcpClient)
                Dim socket = If(tcp IsNot Nothing, tcp.Client, TryCast(inner.GetType().GetField("sock", PrivateField).GetValue(inner), Net.Sockets.Socket))
                socket.Shutdown(Net.Sockets.SocketShutdown.Both)
            Catch ex As Exception
                Log.Debug(ex, "Error on closing an LDAP connection")
            End Try
        End Sub

        ''' <summary>
        ''' The entries this class opens: on Mono their connection is closed through Disconnect.
        ''' </summary>
        Private Class ClosingDirectoryEntry
            Inherits DirectoryServices.DirectoryEntry

            Public Sub New(ByVal path As String, ByVal userName As String, ByVal password As String, ByVal authenticationType As DirectoryServices.AuthenticationTypes)
                MyBase.New(path, userName, password, authenticationType)
            End Sub

            ''' <summary>
            ''' The connection is shut down before the base Dispose runs; a finalizer call, or any
            ''' call off Mono, adds nothing.
            ''' </summary>
            Protected Overrides Sub Dispose(ByVal disposing As Boolean)
                If disposing AndAlso OnMono Then Disconnect(Me, GetType(DirectoryServices.DirectoryEntry))
                MyBase.Dispose(disposing)
            End Sub
        End Class

        ''' <summary>
        ''' Escapes a value for use inside an LDAP search filter
        ''' </summary>
        ''' <param name="value">raw value</param>
        ''' <returns>escaped value</returns>
        Private Shared Function EscapeLdapFilterValue(ByVal value As String) As String
            ' Replaces backslash, asterisk, parentheses and NUL with a backslash and two hex
            ' digits so the text matches literally and does not act as a wildcard or grouping:
            ' "a*(b)" becomes "a\2a\28b\29". Null or empty input is returned as it is.
            If String.IsNullOrEmpty(value) Then Return value
            Dim sb As New System.Text.StringBuilder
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
        ''' Like GetAdDomainString but with uppercase DC= and empty segments kept: "sales..corp"
        ''' gives "DC=sales,DC=,DC=corp".
        ''' </summary>
        Public Shared Function GetDomainPath(domain As String) As String
            Dim lst As String() = domain.Split(New Char() {"."c})
            For I As Integer = 0 To lst.Length - 1
                lst(I) = "DC=" & lst(I)
            Next
            Return String.Join(",", lst)
        End Function

        ''' <summary>
        ''' Returns the text of each value, or an empty list when the attribute is absent.
        ''' </summary>
        Public Shared Function GetAllProperties(entry As DirectoryServices.DirectoryEntry, propertyName As String) As List(Of String)
            Dim lst As New List(Of String)
            If entry.Properties.Contains(propertyName) Then
                For Each pds As Object In entry.Properties(propertyName)
                    lst.Add(pds.ToString())
                Next
            End If
            Return lst
        End Function


        ''' <summary>
        ''' A missing attribute gives defaultValue. For String every value is joined with single
        ''' spaces, so values "x" and "y" give "x y"; String() and Object() return all values; any
        ''' other T takes Value, which is an array when the attribute holds several values. A Value
        ''' that cannot be cast is logged and defaultValue is returned.
        ''' </summary>
        Public Shared Function GetProperty(Of T)(ByVal entry As DirectoryServices.DirectoryEntry, ByVal propertyName As String, ByVal defaultValue As T) As T
            If entry.Properties.Contains(propertyName) Then
                Dim ret As DirectoryServices.PropertyValueCollection = entry.Properties(propertyName)
                If GetType(T) Is GetType(String) Then
                    Dim lst As New List(Of String)
                    For Each pds As Object In ret
                        lst.Add(pds.ToString())
                    Next
                    Return CType(CType(String.Join(" ", lst.ToArray), Object), T)
                ElseIf GetType(T) Is GetType(String()) Then
                    Dim lst As New List(Of String)
                    For Each pds As Object In ret
                        lst.Add(pds.ToString())
                    Next
                    Return CType(CType(lst.ToArray, Object), T)
                ElseIf GetType(T) Is GetType(Object()) Then
                    Dim lst As New List(Of Object)
                    For Each pds As Object In ret
                        lst.Add(pds)
                    Next
                    Return CType(CType(lst.ToArray, Object), T)
                Else
                    Try
                        ' Text in any other layout throws inside the Try and gives defaultValue; a
                        ' parsed value comes back as UTC.
                        If GetType(T) Is GetType(DateTime) AndAlso TypeOf ret.Value Is String Then
                            ' Mono hands GeneralizedTime over as text, e.g. "20240301120000.0Z".
                            Return CType(CType(DateTime.ParseExact(CStr(ret.Value), "yyyyMMddHHmmss.0Z", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AssumeUniversal Or Globalization.DateTimeStyles.AdjustToUniversal), Object), T)
                        End If
                        Return CType(ret.Value, T)
                    Catch ex As Exception
                        Log.Debug(ex, "Error on casting value to {0}. Actual type: {1} ({2})", GetType(T), ret.Value.GetType(), ret.Value.ToString())
                        Return defaultValue
                    End Try
                End If
            End If
            Return defaultValue
        End Function


        ''' <summary>
        ''' Multi-valued attributes come back joined with spaces; an absent one comes back as an
        ''' empty string.
        ''' </summary>
        Public Shared Function GetPropertyAsString(ByVal entry As DirectoryServices.DirectoryEntry, ByVal propertyName As String) As String
            Return GetProperty(Of String)(entry, propertyName, String.Empty)
        End Function


        ''' <summary>
        ''' Replaces all values: the attribute is cleared first, so Nothing or an empty list leaves
        ''' it empty. The changes stay in the entry's property cache, because nothing here calls
        ''' CommitChanges.
        ''' </summary>
        Public Shared Sub SetProperty(ByVal entry As DirectoryServices.DirectoryEntry, ByVal propertyName As String, ByVal values As List(Of Object))
            entry.Properties(propertyName).Clear()
            If values IsNot Nothing Then
                For Each value As Object In values
                    entry.Properties(propertyName).Add(value)
                Next
            End If
        End Sub

        ''' <summary>
        ''' A null or empty string clears the attribute and stores no empty value.
        ''' </summary>
        Public Shared Sub SetProperty(ByVal entry As DirectoryServices.DirectoryEntry, ByVal propertyName As String, ByVal value As String)
            entry.Properties(propertyName).Clear()
            If Not String.IsNullOrEmpty(value) Then
                entry.Properties(propertyName).Add(value)
            End If
        End Sub

        ''' <summary>
        ''' Nothing clears the attribute; any other value replaces the existing values with that one
        ''' value.
        ''' </summary>
        Public Shared Sub SetProperty(ByVal entry As DirectoryServices.DirectoryEntry, ByVal propertyName As String, ByVal value As Object)
            entry.Properties(propertyName).Clear()
            If value IsNot Nothing Then
                entry.Properties(propertyName).Add(value)
            End If
        End Sub


        ''' <summary>
        ''' Clears only an attribute the entry already has; absent attributes are left alone.
        ''' </summary>
        Public Shared Sub RemoveProperty(ByVal entry As DirectoryServices.DirectoryEntry, ByVal propertyName As String)
            If entry.Properties.Contains(propertyName) Then
                entry.Properties(propertyName).Clear()
            End If

        End Sub

        ''' <summary>
        ''' Get ADObject by email address and root DirectoryEntry object
        ''' </summary>
        ''' <param name="email">email address</param>
        ''' <param name="root">root DirectoryEntry</param>
        ''' <param name="adCache">ADCache object</param>
        ''' <returns>ADObject</returns>
        ''' <remarks></remarks>
        Public Shared Function GetObjectByEmail(ByVal email As String, ByVal root As DirectoryServices.DirectoryEntry, ByVal adCache As ADCache) As ADObject
            ' Matches either the mail attribute or a proxy address with the "smtp:" prefix, so
            ' "a@b" gives "(|(mail=a@b)(proxyAddresses=smtp:a@b))" after escaping. Returns Nothing
            ' when no object matches.
            Dim filter As String = String.Format("(|(mail={0})(proxyAddresses=smtp:{0}))", EscapeLdapFilterValue(email))
            Dim sr As DirectoryServices.SearchResult = SearchOne(root, filter, DirectoryServices.SearchScope.Subtree)
            If sr Is Nothing Then
                Return Nothing
            Else
                Using de As DirectoryServices.DirectoryEntry = GetDirectoryEntryFromSearchResult(sr)
                    Return ADObjectFactory.GetADObject(de, adCache, de.GetObjectGuid())
                End Using
            End If
        End Function

        ''' <summary>
        ''' Binds the path through GetDirectoryEntryByPath, so failures arrive wrapped in
        ''' ActiveDirectoryException.
        ''' </summary>
        Public Function GetObjectByPath(path As String) As ADObject
            Using de As DirectoryServices.DirectoryEntry = Me.GetDirectoryEntryByPath(path)
                Return ADObjectFactory.GetADObject(de, Me.ADCache, de.GetObjectGuid())
            End Using
        End Function

        ''' <summary>
        ''' When True, a loaded cache with no hit for an address answers Nothing and does not fall
        ''' through to a directory search.
        ''' </summary>
        Public Property UseCacheOnly As Boolean = False

        ''' <summary>
        ''' Get object by email with cache
        ''' </summary>
        ''' <param name="email">object email</param>
        ''' <returns>ADObject</returns>
        ''' <remarks></remarks>
        Public Function GetObjectByEmail(ByVal email As String) As ADObject
            ' The cached lookup runs first: the proxy-address and mail indexes are both searched
            ' and their keys merged. Exactly one key leads straight to that key's cached
            ' distinguishedName and a new bind. Zero keys return Nothing when the address is
            ' already listed as external or UseCacheOnly is set. Zero keys otherwise, several
            ' keys, or any cache error fall through to the directory search.
            If String.IsNullOrEmpty(email) Then Return Nothing
            Dim ret As ADObject = Nothing
            Using st As New Stopwatcher(Sub(m)
                                            Log.Debug("GetObjectByEmail: {0:0.000} sec; result:{1}", m.Elapsed.TotalSeconds, ret)
                                        End Sub)

                If Me.ADCache IsNot Nothing AndAlso ADCache.Loaded Then
                    Try
                        Dim pass As Boolean = True
                        Dim controllers As List(Of String)
                        Do
                            pass = False
                            Dim optimised_proxyhash = Me.ADCache.ProxyAddresses.KeySearch("smtp:" & email)
                            Dim optimized_mail = Me.ADCache.Mails.KeySearch(email)
                            controllers = optimised_proxyhash.Concat(optimized_mail).Distinct.ToList

                            If controllers.Count = 0 Then
                                If Not Me.ADCache.ExternalEmails.Contains(email) AndAlso Not UseCacheOnly Then
                                    Exit Try
                                Else
                                    Return Nothing
                                End If
                            End If
                            If controllers.Count <> 1 Then Exit Try
                            If Not pass Then Exit Do
                            Using dirEntry = Me.GetDirectoryEntry(Me.ADCache.GetProperty(Of String)(controllers.First(), "distinguishedName"))
                                ret = ADObjectFactory.GetADObject(dirEntry, Me.ADCache, dirEntry.GetObjectGuid())
                            End Using
                        Loop

                        Using dirEntry = Me.GetDirectoryEntry(Me.ADCache.GetProperty(Of String)(controllers.First(), "distinguishedName"))
                            ret = ADObjectFactory.GetADObject(dirEntry, Me.ADCache, dirEntry.GetObjectGuid())
                        End Using

                    Catch ex As Exception
                        Log.Debug(ex, "Error on get object by email in cache")
                    End Try
                End If

                ' else search in AD
                If ret Is Nothing Then
                    DoWithAttempts(Sub()
                                       Using de As DirectoryServices.DirectoryEntry = GetDomainRootDirectoryObject()
                                           ret = GetObjectByEmail(email, de, Me.ADCache)
                                       End Using
                                   End Sub)

                    If ret Is Nothing AndAlso Me.ADCache IsNot Nothing Then
                        Me.ADCache.ExternalEmails.Add(email)
                    End If
                End If

            End Using
            Return ret
        End Function

        ''' <summary>
        ''' Get recipient object by legacy exchange DN
        ''' </summary>
        ''' <param name="legacyExchangeDN">legacyExcahngeDN value of recipient</param>
        ''' <param name="root">parent DirectoryEntry object</param>
        ''' <param name="adCache">ADCache object</param>
        ''' <returns>IADMailRecipient</returns>
        ''' <remarks></remarks>
        Public Shared Function GetMailRecipient(ByVal legacyExchangeDN As String, ByVal root As DirectoryServices.DirectoryEntry, ByVal adCache As ADCache) As IADMailRecipient
            ' Exact match on the escaped legacyExchangeDN; an object that is found but does not
            ' implement IADMailRecipient gives Nothing, the same as no match.
            Dim filter As String = "(&(legacyExchangeDN=" & EscapeLdapFilterValue(legacyExchangeDN) & "))"
            Dim sr As DirectoryServices.SearchResult = SearchOne(root, filter, DirectoryServices.SearchScope.Subtree)
            If sr Is Nothing Then
                Return Nothing
            Else
                Using de As DirectoryServices.DirectoryEntry = GetDirectoryEntryFromSearchResult(sr)
                    Dim obj As ADObject = ADObjectFactory.GetADObject(de, adCache, de.GetObjectGuid())
                    If TypeOf obj Is IADMailRecipient Then
                        Return CType(obj, IADMailRecipient)
                    Else
                        Return Nothing
                    End If
                End Using
            End If
        End Function

        ''' <summary>
        ''' Repeat AD operation ignoring errors
        ''' </summary>
        ''' <param name="proc">code inside with ad polling</param>
        ''' <param name="threadPool">Thread polling object</param>
        ''' <param name="attempts">Attempts count</param>
        ''' <param name="timeout">Timeout per attempt</param>
        ''' <param name="errorPause">delay between</param>
        ''' <param name="throwIfFailed">throw or ignore error if failed</param>
        Public Shared Sub DoWithAttempts(ByVal proc As System.Action, ByVal threadPool As AbortableThreadPool, ByVal attempts As Integer, ByVal timeout As TimeSpan, ByVal errorPause As TimeSpan, ByVal throwIfFailed As Boolean)
            ' Runs proc on the pool and waits up to timeout for its reset event; an attempt that
            ' does not finish in time is cancelled through the pool. The counter drops before each
            ' run, so attempts = 3 allows three runs, and 0 or less still allows one.
            Dim param = New Object()

            Dim vError As Exception = Nothing
            Do
                attempts -= 1

                Dim queuedItem As WorkItem = threadPool.QueueUserWorkItem(Function(state)
                                                                              proc.Invoke()
                                                                              Return True
                                                                          End Function, param, False)

                ' WaitAll on this single handle just waits for this item; a False return means the
                ' timeout passed first.
                If Not Threading.WaitHandle.WaitAll(New Threading.WaitHandle() {queuedItem.ManualResetEvent}, timeout, False) Then threadPool.Cancel(queuedItem, True)

                vError = queuedItem.Error

                ' Success ends the loop. A failure on the last attempt is rethrown when
                ' throwIfFailed is True and ignored otherwise; earlier failures wait one second
                ' before the next run.
                If queuedItem.Error Is Nothing Then
                    Exit Do
                End If

                If attempts <= 0 Then
                    If throwIfFailed Then Throw vError
                    Exit Do
                Else
                    Threading.Thread.Sleep(1000)
                End If
            Loop
        End Sub

        ''' <summary>
        ''' Retries COM errors, DirectoryServicesCOMException included since it derives from
        ''' COMException, with a one-second pause, for up to six runs in all; the sixth failure is
        ''' rethrown. Any other exception escapes on the first run.
        ''' </summary>
        Public Shared Sub DoWithAttempts(proc As System.Action)
            Dim attempts As Integer = 0
            Do
                Try
                    attempts += 1
                    proc.Invoke()
                    Exit Do
                Catch ex As System.Runtime.InteropServices.COMException
                    If attempts > 5 Then Throw
                    Threading.Thread.Sleep(TimeSpan.FromSeconds(1))
                End Try
            Loop
        End Sub

        ''' <summary>
        ''' Get IADMailRecipient object by legacy exchange DN
        ''' </summary>
        ''' <param name="legacyExchangeDN">value of recipient legacyExchangeDN</param>
        ''' <returns>IADMailRecipient object</returns>
        ''' <remarks></remarks>
        Public Function GetMailRecipient(ByVal legacyExchangeDN As String) As IADMailRecipient
            ' Runs the shared lookup against the default naming context and retries COM errors
            ' through DoWithAttempts; Nothing means no recipient has that legacyExchangeDN.
            Dim tlmailRecipent As IADMailRecipient = Nothing
            DoWithAttempts(Sub()
                               Using de As DirectoryServices.DirectoryEntry = Me.GetDomainRootDirectoryObject()
                                   tlmailRecipent = GetMailRecipient(legacyExchangeDN, de, Me.ADCache)
                               End Using
                           End Sub)
            Return tlmailRecipent
        End Function

        ''' <summary>
        ''' Reads every user object under the default naming context, and readAction sees each
        ''' object before it is added. A failure on one item, including one thrown by readAction, is
        ''' logged and passed to errorAction; that item stays out of the list while the loop goes
        ''' on. The closing log compares the count of successes with the search total.
        ''' </summary>
        Public Function GetAllUsers(Optional ByVal readAction As Action(Of ADObject) = Nothing, Optional ByVal errorAction As Action(Of DirectoryServices.SearchResult, Exception) = Nothing) As List(Of ADUser)
            Dim usersLst As New List(Of ADUser)
            Using rootDO As DirectoryServices.DirectoryEntry = GetDomainRootDirectoryObject()
                Using searchResult As DirectoryServices.SearchResultCollection = Search(rootDO, "(objectClass=user)", DirectoryServices.SearchScope.Subtree)
                    Dim searchCount As Object = searchResult.Count()
                    Dim counter As Integer = 0
                    For Each srItem As DirectoryServices.SearchResult In searchResult
                        Try
                            Using de As DirectoryServices.DirectoryEntry = GetDirectoryEntryFromSearchResult(srItem)
                                Dim user = ADUser.GetUser(de, Me.ADCache, de.GetObjectGuid())

                                If readAction IsNot Nothing Then
                                    readAction(user)
                                End If

                                usersLst.Add(user)
                            End Using
                            counter += 1
                        Catch ex As Exception
                            Log.Error(ex, String.Format("error on read user {0}", srItem.Path))
                            If errorAction IsNot Nothing Then
                                errorAction(srItem, ex)
                            End If
                        End Try
                    Next
                    Log.Debug("Query {0} for (objectClass=user) fetched {1} items. Query returns {2} items", rootDO.Path, counter, searchCount)
                End Using
            End Using
            Return usersLst
        End Function

        ''' <summary>
        ''' The same flow as GetAllUsers, for group objects.
        ''' </summary>
        Public Function GetAllGroups(Optional ByVal readAction As Action(Of ADObject) = Nothing, Optional ByVal errorAction As Action(Of DirectoryServices.SearchResult, Exception) = Nothing) As List(Of ADGroup)
            Dim groupsLst As New List(Of ADGroup)
            Using rootDO As DirectoryServices.DirectoryEntry = GetDomainRootDirectoryObject()
                Using searchResult As DirectoryServices.SearchResultCollection = Search(rootDO, "(objectClass=group)", DirectoryServices.SearchScope.Subtree)
                    Dim searchCount As Object = searchResult.Count()
                    Dim counter As Integer = 0
                    For Each srItem As DirectoryServices.SearchResult In searchResult
                        Try
                            Using de As DirectoryServices.DirectoryEntry = GetDirectoryEntryFromSearchResult(srItem)
                                Dim group = ADGroup.GetGroup(de, Me.ADCache, de.GetObjectGuid())
                                If readAction IsNot Nothing Then
                                    readAction(group)
                                End If
                                groupsLst.Add(group)
                            End Using
                            counter += 1
                        Catch ex As Exception
                            Log.Error(ex, String.Format("error on read group {0}", srItem.Path))
                            If errorAction IsNot Nothing Then
                                errorAction(srItem, ex)
                            End If
                        End Try
                    Next
                    Log.Debug("Query {0} for (objectClass=group) fetched {1} items. Query returns {2} items", rootDO.Path, counter, searchCount)
                End Using
            End Using
            Return groupsLst
        End Function


        ''' <summary>
        ''' The same flow as GetAllUsers, for organizational units.
        ''' </summary>
        Public Function GetAllOrgUnits(Optional ByVal readAction As Action(Of ADObject) = Nothing, Optional ByVal errorAction As Action(Of DirectoryServices.SearchResult, Exception) = Nothing) As List(Of ADOrganizationalUnit)
            Dim orgunitsLst As New List(Of ADOrganizationalUnit)
            Using rootDO As DirectoryServices.DirectoryEntry = GetDomainRootDirectoryObject()
                Using searchResult As DirectoryServices.SearchResultCollection = Search(rootDO, "(objectClass=organizationalUnit)", DirectoryServices.SearchScope.Subtree)
                    Dim searchCount As Object = searchResult.Count()
                    Dim counter As Integer = 0
                    For Each srItem As DirectoryServices.SearchResult In searchResult
                        Try
                            Using de As DirectoryServices.DirectoryEntry = GetDirectoryEntryFromSearchResult(srItem)
                                Dim ou As ADOrganizationalUnit = ADOrganizationalUnit.GetOrganizationalUnit(de, Me.ADCache, de.GetObjectGuid())
                                If readAction IsNot Nothing Then
                                    readAction(ou)
                                End If
                                orgunitsLst.Add(ou)
                            End Using
                            counter += 1
                        Catch ex As Exception
                            Log.Error(ex, String.Format("error on read OU {0}", srItem.Path))
                            If errorAction IsNot Nothing Then
                                errorAction(srItem, ex)
                            End If
                        End Try

                    Next
                    Log.Debug("Query {0} for (objectClass=organizationalUnit) fetched {1} items. Query returns {2} items", rootDO.Path, counter, searchCount)
                End Using
            End Using
            Return orgunitsLst
        End Function

        ''' <summary>
        ''' Unlike GetAllUsers, a failure on any item ends the whole read with that exception.
        ''' </summary>
        Public Function GetAllMailEnabledUsers() As List(Of ADUser)
            Dim usersLst As New List(Of ADUser)
            Using rootDO As DirectoryServices.DirectoryEntry = GetDomainRootDirectoryObject()
                Using searchResult As DirectoryServices.SearchResultCollection = Search(rootDO, "(&(objectClass=user)(mail=*))", DirectoryServices.SearchScope.Subtree)
                    Dim searchCount As Object = searchResult.Count()
                    Dim counter As Integer = 0
                    For Each srItem As DirectoryServices.SearchResult In searchResult
                        Using de As DirectoryServices.DirectoryEntry = GetDirectoryEntryFromSearchResult(srItem)
                            usersLst.Add(ADUser.GetUser(de, Me.ADCache, de.GetObjectGuid()))
                        End Using
                        counter += 1
                    Next
                    Log.Debug("Query {0} for (&(objectClass=user)(mail=*)) fetched {1} items. Query returns {2} items", rootDO.Path, counter, searchCount)
                End Using
            End Using
            Return usersLst
        End Function

        ''' <summary>
        ''' Returns the first group whose name matches the escaped value exactly, or Nothing when
        ''' none does.
        ''' </summary>
        Public Function GetGroup(ByVal groupName As String) As ADGroup

            Using rootDO As DirectoryServices.DirectoryEntry = GetDomainRootDirectoryObject()
                Dim sr As DirectoryServices.SearchResult = SearchOne(rootDO, "(&(objectClass=group)(objectCategory=group)(name=" & EscapeLdapFilterValue(groupName) & "))", DirectoryServices.SearchScope.Subtree)
                If sr Is Nothing Then
                    Return Nothing
                Else
                    Using de As DirectoryServices.DirectoryEntry = GetDirectoryEntryFromSearchResult(sr)
                        Return ADGroup.GetGroup(de, Me.ADCache, de.GetObjectGuid())
                    End Using
                End If
            End Using
        End Function

        ''' <summary>
        ''' Limited to person user objects; matches mail or an smtp: proxy address in the same way
        ''' as the shared GetObjectByEmail.
        ''' </summary>
        Public Function GetUserByEmail(ByVal email As String) As ADUser
            Using rootDO As DirectoryServices.DirectoryEntry = GetDomainRootDirectoryObject()
                Dim filter As String = String.Format("(&(objectClass=user)(objectCategory=person)(|(mail={0})(proxyAddresses=smtp:{0})))", EscapeLdapFilterValue(email))

                Dim sr As DirectoryServices.SearchResult = SearchOne(rootDO, filter, DirectoryServices.SearchScope.Subtree)
                If sr Is Nothing Then
                    Return Nothing
                Else
                    Using de As DirectoryServices.DirectoryEntry = GetDirectoryEntryFromSearchResult(sr)
                        Return ADUser.GetUser(de, Me.ADCache, de.GetObjectGuid())
                    End Using
                End If
            End Using
        End Function

        ''' <summary>
        ''' Nothing when no person user has that sAMAccountName.
        ''' </summary>
        Public Function GetUserBysamAccountName(ByVal samAccountName As String) As ADUser
            Using rootDO As DirectoryServices.DirectoryEntry = GetDomainRootDirectoryObject()
                Dim filter As String = "(&(objectClass=user)(objectCategory=person)(samAccountName=" & EscapeLdapFilterValue(samAccountName) & "))"

                Dim sr As DirectoryServices.SearchResult = SearchOne(rootDO, filter, DirectoryServices.SearchScope.Subtree)
                If sr Is Nothing Then
                    Return Nothing
                Else
                    Using de As DirectoryServices.DirectoryEntry = GetDirectoryEntryFromSearchResult(sr)
                        Return ADUser.GetUser(de, Me.ADCache, de.GetObjectGuid())
                    End Using
                End If
            End Using
        End Function

        ''' <summary>
        ''' Returns each user, group and OU changed after whenChanged, with the type of each chosen
        ''' by ADObjectFactory. The Date is written as it stands in generalized-time digits with
        ''' ".0z" appended, with no time-zone conversion.
        ''' </summary>
        Public Function UpdateCache(ByVal whenChanged As Date) As List(Of ADObject)
            Dim objects As New List(Of ADObject)
            Using rootDO As DirectoryServices.DirectoryEntry = GetDomainRootDirectoryObject()
                Dim filter As String = String.Format("(&(|(objectClass=user)(objectClass=group)(objectClass=organizationalUnit))(whenChanged>{0:yyyyMMddHHmmss}.0z))", whenChanged)
                Using searchResults As DirectoryServices.SearchResultCollection = Search(rootDO, filter, DirectoryServices.SearchScope.Subtree)
                    For Each sr As DirectoryServices.SearchResult In searchResults
                        Using item As DirectoryServices.DirectoryEntry = GetDirectoryEntryFromSearchResult(sr)
                            objects.Add(ADObjectFactory.GetADObject(item, Me.ADCache, item.GetObjectGuid()))
                        End Using
                    Next
                End Using
            End Using
            Return objects
        End Function

        ''' <summary>
        ''' Recursively collect all containers (OUs and root domain). Only immediate children of parent container is collected.
        ''' </summary>
        ''' <param name="container">Parent container or nothing to get root containers</param>
        ''' <returns></returns>
        Public Function GetContainers(container As ADContainer) As List(Of ADContainer)
            ' Each child of the given container, or of the domain root when container is Nothing,
            ' is built through ADObjectFactory; children that are not ADContainer objects are
            ' built too and then dropped.
            Dim lst As New List(Of ADContainer)
            Using rootDO As DirectoryServices.DirectoryEntry = If(container IsNot Nothing, GetDirectoryEntry(container), GetDomainRootDirectoryObject())
                For Each item As DirectoryServices.DirectoryEntry In rootDO.Children

                    Dim obj As ADObject = ADObjectFactory.GetADObject(item, Me.ADCache, item.GetObjectGuid())
                    If TypeOf obj Is ADContainer Then
                        lst.Add(DirectCast(obj, ADContainer))
                    End If

                Next

            End Using
            Return lst
        End Function


        ''' <summary>
        ''' An empty list accepts every name. A pattern containing "*" is matched with the Like
        ''' operator on lowercased text, so "*.site1.corp" accepts "dc1.site1.corp"; other entries
        ''' must equal the name, ignoring case. An exception, such as a Nothing name checked against
        ''' a pattern, is logged and gives False.
        ''' </summary>
        Public Shared Function IsPreferredController(ByVal fdqn As String) As Boolean
            Try
                If PreferredControllers.Count = 0 Then Return True
                For Each itm As String In PreferredControllers
                    If itm.Contains("*") AndAlso fdqn.ToLower Like itm.ToLower Then
                        Return True
                    End If
                    If String.Compare(fdqn, itm, True) = 0 Then
                        Return True
                    End If
                Next
            Catch ex As Exception
                Log.Debug(ex, "Failed to check preferred controller")
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Moves the controller to the front and pins it, so GetDirectoryEntry uses this server
        ''' alone from then on; GetEntryByContext still walks the whole list.
        ''' </summary>
        Public Sub SetPrimaryController(fdqn As String)
            ChangeControllerOrder(fdqn)
            _originatingServer = fdqn
        End Sub

    End Class
End Namespace
