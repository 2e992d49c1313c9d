' Stand-in for the Exchange Management Shell: runs the cmdlets the server issues against an XML state file.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Xml.Linq

Namespace System.Management.Automation

    Friend NotInheritable Class ExchangeShell
        Private Shared ReadOnly Gate As New Object

        ' Cmdlet -> accepted parameters (Confirm is accepted everywhere).
        Private Shared ReadOnly Cmdlets As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase) From {
            {"Get-Queue", {"Identity"}},
            {"Get-ReceiveConnector", {"Identity"}},
            {"New-ReceiveConnector", {"Name", "Bindings", "RemoteIPRanges", "AuthMechanism", "Enabled", "Fqdn", "PermissionGroups", "Server",
                                      "MaxAcknowledgementDelay", "TarpitInterval", "MaxMessageSize", "Usage", "Banner"}},
            {"Remove-ReceiveConnector", {"Identity"}},
            {"Get-TransportAgent", {"Identity"}},
            {"Install-TransportAgent", {"Name", "TransportAgentFactory", "AssemblyPath"}},
            {"Uninstall-TransportAgent", {"Identity"}},
            {"Enable-TransportAgent", {"Identity"}},
            {"Disable-TransportAgent", {"Identity"}},
            {"Get-EmailAddressPolicy", {"Identity"}},
            {"Stop-Service", {"Name", "Force"}},
            {"Start-Service", {"Name"}}
        }

        Friend Shared ReadOnly Property StatePath As String
            Get
                Dim p = System.Environment.GetEnvironmentVariable("EXCHANGE_SHELL_STATE")
                Return If(String.IsNullOrEmpty(p), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "exchange-state.xml"), p)
            End Get
        End Property

        ' Which snap-in an install registers follows the server version in the state.
        Friend Shared Sub CheckSnapIn(name As String)
            Dim major As Integer
            SyncLock Gate
                major = New Version(Load().Root.Element("Server").Attribute("Version").Value).Major
            End SyncLock
            Dim registered = If(major >= 15, "Microsoft.Exchange.Management.PowerShell.SnapIn",
                             If(major = 14, "Microsoft.Exchange.Management.PowerShell.E2010",
                             If(major = 8, "Microsoft.Exchange.Management.PowerShell.Admin", "")))
            If Not String.Equals(name, registered, StringComparison.OrdinalIgnoreCase) Then
                Throw New PSSnapInException($"The Windows PowerShell snap-in '{name}' is not installed on this computer.")
            End If
        End Sub

        Friend Shared Function Run(cmdlet As String, args As Dictionary(Of String, Object), snapIns As List(Of String)) As List(Of PSObject)
            Dim accepted As String() = Nothing
            If Not Cmdlets.TryGetValue(cmdlet, accepted) OrElse (snapIns.Count = 0 AndAlso Not cmdlet.EndsWith("-Service", StringComparison.OrdinalIgnoreCase)) Then
                Throw New RuntimeException($"The term '{cmdlet}' is not recognized as the name of a cmdlet, function, script file, or operable program.")
            End If
            For Each name In args.Keys
                ' Confirm passes here on every cmdlet, the Get ones included, though the Exchange
                ' Get cmdlets have no such parameter.
                If Not name.Equals("Confirm", StringComparison.OrdinalIgnoreCase) AndAlso Not accepted.Contains(name, StringComparer.OrdinalIgnoreCase) Then
                    Throw New RuntimeException($"A parameter cannot be found that matches parameter name '{name}'.")
                End If
            Next
            Dim id = If(args.ContainsKey("Identity"), args("Identity").ToString(), Nothing)
            SyncLock Gate
                Dim doc = Load()
                Dim found As List(Of XElement) = Nothing
                Select Case cmdlet.ToLowerInvariant()
                    Case "get-queue" : found = Find(doc, "Queues", id)
                    Case "get-receiveconnector" : found = Find(doc, "ReceiveConnectors", id)
                    Case "get-transportagent" : found = Find(doc, "TransportAgents", id)
                    Case "get-emailaddresspolicy" : found = Find(doc, "EmailAddressPolicies", id)
                    Case "new-receiveconnector"
                        Need(args, "Name", "Bindings", "RemoteIPRanges")
                        Dim name = args("Name").ToString()
                        Dim connectors = Container(doc, "ReceiveConnectors")
                        If connectors.Elements().Any(Function(e) Matches(e, name)) Then
                            Throw New RuntimeException($"A receive connector named '{name}' already exists.")
                        End If
                        Dim connector = New XElement("ReceiveConnector",
                            New XAttribute("Identity", $"{If(args.ContainsKey("Server"), args("Server"), ServerName(doc))}\{name}"))
                        For Each kv In args.Where(Function(a) Not a.Key.Equals("Confirm", StringComparison.OrdinalIgnoreCase))
                            connector.SetAttributeValue(kv.Key, AsText(kv.Value))
                        Next
                        Dim clash = connectors.Elements().FirstOrDefault(Function(e) e.@Bindings = connector.@Bindings AndAlso e.@RemoteIPRanges = connector.@RemoteIPRanges)
                        If clash IsNot Nothing Then
                            Throw New RuntimeException($"The values for Bindings and RemoteIPRanges conflict with receive connector '{clash.@Identity}'.")
                        End If
                        connectors.Add(connector)
                        found = New List(Of XElement) From {connector}
                    Case "remove-receiveconnector"
                        Need(args, "Identity")
                        Find(doc, "ReceiveConnectors", id).Remove()
                    Case "install-transportagent"
                        Need(args, "Name", "TransportAgentFactory", "AssemblyPath")
                        Dim name = args("Name").ToString()
                        Dim agents = Container(doc, "TransportAgents")
                        If agents.Elements().Any(Function(e) Matches(e, name)) Then
                            Throw New RuntimeException($"Transport agent '{name}' already exists.")
                        End If
                        Dim agent = New XElement("TransportAgent", New XAttribute("Identity", name), New XAttribute("Enabled", False),
                                                 New XAttribute("Priority", agents.Elements().Count() + 1),
                                                 New XAttribute("TransportAgentFactory", args("TransportAgentFactory")),
                                                 New XAttribute("AssemblyPath", args("AssemblyPath")))
                        agents.Add(agent)
                        found = New List(Of XElement) From {agent}
                    Case "uninstall-transportagent"
                        Need(args, "Identity")
                        Find(doc, "TransportAgents", id).Remove()
                    Case "enable-transportagent", "disable-transportagent"
                        Need(args, "Identity")
                        ' Enabled changes in the state at once, while in Exchange enabling or
                        ' disabling an agent only takes effect after MSExchangeTransport is
                        ' restarted.
                        For Each agent In Find(doc, "TransportAgents", id)
                            agent.SetAttributeValue("Enabled", cmdlet.StartsWith("Enable", StringComparison.OrdinalIgnoreCase))
                        Next
                    Case "stop-service", "start-service"
                        ' Force is accepted but has no effect: the state holds no service
                        ' dependencies, and Force is what lets PowerShell's Stop-Service stop a
                        ' service that others depend on.
                        Need(args, "Name")
                        Dim services = Container(doc, "Services").Elements().Where(Function(e) String.Equals(e.@Name, args("Name").ToString(), StringComparison.OrdinalIgnoreCase)).ToList()
                        If services.Count = 0 Then Throw New RuntimeException($"Cannot find any service with service name '{args("Name")}'.")
                        Dim stopping = cmdlet.StartsWith("Stop", StringComparison.OrdinalIgnoreCase)
                        services.ForEach(Sub(e) e.SetAttributeValue("Status", If(stopping, "Stopped", "Running")))
                        If Not stopping Then services.ForEach(Sub(e) e.SetAttributeValue("StartTime", Date.Now.ToString("o")))
                End Select
                If Not cmdlet.StartsWith("Get-", StringComparison.OrdinalIgnoreCase) Then doc.Save(StatePath)
                Return If(found Is Nothing, New List(Of PSObject), found.Select(AddressOf ToPSObject).ToList())
            End SyncLock
        End Function

        Private Shared Function Load() As XDocument
            If Not File.Exists(StatePath) Then
                Dim host = Dns.GetHostName()
                Dim fqdn = host
                Try
                    fqdn = Dns.GetHostEntry(host).HostName
                Catch ex As Exception
                End Try
                Dim domain = If(fqdn.Contains("."), fqdn.Substring(fqdn.IndexOf("."c) + 1), fqdn)
                ' The server runs the Exchange version the machine's registry names for the product; without one there is no Exchange (version 0.0, no snap-in).
                Dim version = If(Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\ci solution\MailPolicy")?.GetValue("ExchangeVersion"), "0.0")
                Dim state = New XDocument(
                    <ExchangeShellState>
                        <Server Name=<%= host %> Fqdn=<%= fqdn %> Version=<%= version %>/>
                        <Services>
                            <Service Name="MSExchangeTransport" Status="Running"/>
                            <Service Name="CIMailPolicy" Status="Running"/>
                        </Services>
                        <Queues>
                            <Queue Identity=<%= host & "\Submission" %> DeliveryType="Undefined" Status="Ready" MessageCount="0" NextHopDomain="Submission"/>
                        </Queues>
                        <ReceiveConnectors/>
                        <TransportAgents/>
                        <EmailAddressPolicies>
                            <EmailAddressPolicy Identity="Default Policy" Name="Default Policy" Priority="Lowest" IncludedRecipients="AllRecipients"
                                EnabledPrimarySMTPAddressTemplate=<%= "SMTP:@" & domain %>/>
                        </EmailAddressPolicies>
                    </ExchangeShellState>)
                state.Save(StatePath)
            End If
            Return XDocument.Load(StatePath)
        End Function

        Private Shared Function Container(doc As XDocument, name As String) As XElement
            If doc.Root.Element(name) Is Nothing Then doc.Root.Add(New XElement(name))
            Return doc.Root.Element(name)
        End Function

        Private Shared Function ServerName(doc As XDocument) As String
            Return doc.Root.Element("Server").@Name
        End Function

        ' An identity matches the whole Identity, the Name, or the part after "SERVER\".
        Private Shared Function Matches(e As XElement, identity As String) As Boolean
            Return {e.@Identity, e.@Name, e.@Identity?.Substring(e.@Identity.IndexOf("\"c) + 1)}.Any(Function(v) String.Equals(v, identity, StringComparison.OrdinalIgnoreCase))
        End Function

        Private Shared Function Find(doc As XDocument, listName As String, identity As String) As List(Of XElement)
            Dim items = Container(doc, listName).Elements().Where(Function(e) identity Is Nothing OrElse Matches(e, identity)).ToList()
            If identity IsNot Nothing AndAlso items.Count = 0 Then
                Throw New RuntimeException($"The operation couldn't be performed because object '{identity}' couldn't be found on '{ServerName(doc)}'.")
            End If
            Return items
        End Function

        Private Shared Sub Need(args As Dictionary(Of String, Object), ParamArray names As String())
            Dim missing = names.Where(Function(n) Not args.ContainsKey(n)).ToArray()
            If missing.Length > 0 Then
                Throw New RuntimeException($"Cannot process command because of one or more missing mandatory parameters: {String.Join(" ", missing)}.")
            End If
        End Sub

        Private Shared Function AsText(value As Object) As String
            If TypeOf value Is IEnumerable AndAlso TypeOf value IsNot String Then Return String.Join(",", CType(value, IEnumerable).Cast(Of Object))
            Return Convert.ToString(value, CultureInfo.InvariantCulture)
        End Function

        ' Attribute text comes back typed: Boolean, Int32, or String.
        Private Shared Function ToPSObject(e As XElement) As PSObject
            ' Each type is guessed from the text, so a string attribute that reads True or 12
            ' comes back as Boolean or Int32, unlike Exchange objects, whose properties keep their
            ' declared types.
            Dim o = New PSObject()
            For Each a In e.Attributes()
                Dim b As Boolean, n As Integer
                o.Properties.Add(New PSPropertyInfo(a.Name.LocalName,
                    If(Boolean.TryParse(a.Value, b), CObj(b), If(Integer.TryParse(a.Value, NumberStyles.None, CultureInfo.InvariantCulture, n), CObj(n), a.Value))))
            Next
            Return o
        End Function
    End Class

End Namespace
