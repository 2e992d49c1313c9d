' Drives Exchange management through in-process PowerShell runspaces: it installs, enables,
' disables and removes the CIMailPolicyAgent transport agent and the CIMailPolicyReceiverConnector
' receive connector, and reads queues, connectors, agents and address policies. Each
' runspace-using method takes an optional runspace; when none is given it builds and opens one
' from CreateRunspaceConfiguration, which loads the first Exchange snap-in that works and caches
' its name in shared state for later calls and for ExchangeVersionBySnapIn. Each cmdlet runs in
' its own pipeline, and results are matched through their Identity property. Agent changes are
' wrapped in stops, starts or restarts of the msexchangetransport service, with a script fallback
' in RestartService.
Imports System.IO
Imports System.Management.Automation
Imports System.Management.Automation.Runspaces
Imports System.ServiceModel.Channels
Imports System.ServiceProcess
Imports System.Threading
Imports GALVENO.MailPolicy.Core
Imports GALVENO.MailPolicy.Core.Logging

Namespace Exchange
Public Class Powershell
    ''' <summary>
    ''' Used as the Name when the agent is installed and as the Identity for enable, disable,
    ''' uninstall and the existence checks, so all of them must agree on this exact string.
    ''' </summary>
    Public Const TransportAgentIdentity As String = "CIMailPolicyAgent"
    ''' <summary>
    ''' Used as the Name when the connector is created and as the Identity for removal; lookups
    ''' accept an exact case-insensitive match or any identity that contains it.
    ''' </summary>
    Public Const ReceiveConnectorIdentity As String = "CIMailPolicyReceiverConnector"
    Private Shared Log As ILogger = LogManager.GetLogger("Powershell")
    ''' <summary>
    ''' Shared cache of the snap-in name that first loaded successfully; it stays empty until
    ''' CreateRunspaceConfiguration succeeds once, and ExchangeVersionBySnapIn maps it to a number.
    ''' </summary>
    Private Shared LoadedSnapIn As String = String.Empty

    ''' <summary>
    ''' Serializes CreateRunspaceConfiguration so concurrent callers do not race while probing
    ''' snap-ins and writing LoadedSnapIn.
    ''' </summary>
    Private Shared _lock As Object = New Object

    ''' <summary>
    ''' Writes each object returned by a pipeline at Debug level, using the object's default string
    ''' form.
    ''' </summary>
    Public Shared Sub LogInvoke(result As IEnumerable(Of PSObject))
        For Each info As PSObject In result
            Log.Debug("{0}", info)
        Next
    End Sub

    Public Shared Function CreatePipeLine(rs As Runspace) As Pipeline
        Return rs.CreatePipeline()
    End Function

    Public Shared Function CreateRunspaceConfiguration() As RunspaceConfiguration
        ' The whole probe-and-cache sequence runs under the lock, so only one caller at a time can
        ' set LoadedSnapIn.
        SyncLock _lock
            Using New Stopwatcher(Sub(t) Log.Debug("Create runspace:{0}", t.TotalSeconds))
                Dim rsConfig As RunspaceConfiguration = System.Management.Automation.Runspaces.RunspaceConfiguration.Create()
                Dim ex As PSSnapInException = Nothing
                ' On the first call the snap-ins are tried in the listed order, and the first one
                ' that AddPSSnapIn accepts wins; later calls skip the probing and add the cached
                ' name directly.
                If String.IsNullOrEmpty(LoadedSnapIn) Then
                    Dim snapIns As String() = {
                        "Microsoft.Exchange.Management.PowerShell.SnapIn",
                        "Microsoft.Exchange.Management.PowerShell.Admin",
                        "Microsoft.Exchange.Management.PowerShell.E2010"
                    }
                    For Each snapIn In snapIns
                        ' A failing AddPSSnapIn throws, and the empty catch moves on to the next
                        ' candidate, so a host that offers only the third name still succeeds on
                        ' its third attempt.
                        Try
                            rsConfig.AddPSSnapIn(snapIn, ex)
                            LoadedSnapIn = snapIn
                            Return rsConfig
                        Catch exception As Exception
                        End Try
                    Next
                End If
                ' Reached only when the cache was already filled on entry, or when every candidate
                ' threw; in the second case LoadedSnapIn is still empty and the exception below is
                ' raised.
                If Not String.IsNullOrEmpty(LoadedSnapIn) Then
                    rsConfig.AddPSSnapIn(LoadedSnapIn, ex)
                    Return rsConfig
                Else
                    Throw New Exception("Can't load Exchange snapIn")
                End If
            End Using
        End SyncLock
    End Function

    ''' <summary>
    ''' Maps the cached snap-in name to a version number. If nothing has loaded yet, it first tries
    ''' to load a snap-in and ignores any failure, so a host without a loadable snap-in gets -1
    ''' instead of an exception.
    ''' </summary>
    Public Shared Function ExchangeVersionBySnapIn() As Integer
        If String.IsNullOrEmpty(LoadedSnapIn) Then
            Try
                CreateRunspaceConfiguration()
            Catch ex As Exception

            End Try
        End If
        ' The comparison is exact and case-sensitive against the same three names probed in
        ' CreateRunspaceConfiguration.
        Select Case LoadedSnapIn
            Case "Microsoft.Exchange.Management.PowerShell.SnapIn"
                Return 2013
            Case "Microsoft.Exchange.Management.PowerShell.Admin"
                Return 2007
            Case "Microsoft.Exchange.Management.PowerShell.E2010"
                Return 2010
            Case Else
                Return -1
        End Select

    End Function

    ''' <summary>
    ''' Existence depends only on GetMailPolicyReceiveConnector finding a match, which accepts an
    ''' exact or substring identity match.
    ''' </summary>
    Public Shared Function IsReceiveConnectorExist(Optional rs As Runspace = Nothing) As Boolean
        Log.Trace("Checking receive connector is installed in Exchange {0}", Environment.ExchangeVersion)
        If GetMailPolicyReceiveConnector() IsNot Nothing Then
            Log.Trace("Receive connector is exist")
            Return True
        Else
            Log.Trace("Receive connector is not exist")
            Return False
        End If

    End Function

    Public Shared Function IsTransportAgentExist(Optional rs As Runspace = Nothing) As Boolean
        Log.Trace("Checking is Agent is installed in Exchange {0}", Environment.ExchangeVersion)
        Dim list = GetTransportAgentsList()
        ' Exact, case-sensitive comparison of each agent's Identity string with
        ' TransportAgentIdentity.
        If list.Any(Function(f) f = TransportAgentIdentity) Then
            Log.Trace("Agent exist")
            Return True
        Else
            Log.Trace("Agent not exist")
            Return False
        End If
    End Function

    Public Shared Function GetReceiveConnectorsList(Optional rs As Runspace = Nothing) As List(Of String)
        Dim results As List(Of PSObject) = GetReceiveConnectors(rs)
        ' Projects each connector to the string form of its Identity property; an object whose
        ' Identity value is null would throw here.
        Return results.Select(Function(f) f.Properties("Identity").Value.ToString()).ToList()
    End Function

    ''' <summary>
    ''' get current queue state
    ''' </summary>
    ''' <param name="rs"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetQueue(Optional rs As Runspace = Nothing) As List(Of PSObject)
        Log.Trace("Getting queue state")

        ' Captured before rs may be replaced, so the Finally block disposes only a runspace this
        ' method created and never one the caller passed in.
        Dim shouldClose As Boolean = rs Is Nothing

        Try
            If rs Is Nothing Then
                rs = System.Management.Automation.Runspaces.RunspaceFactory.CreateRunspace(CreateRunspaceConfiguration())
                rs.Open()
            End If

            ' The Return inside Using still runs the Finally block after the list is built, so a
            ' runspace created here is disposed before the caller receives the objects.
            Using pipeline As Pipeline = CreatePipeLine(rs)
                Dim cmd As New System.Management.Automation.Runspaces.Command("Get-Queue")
                pipeline.Commands.Add(cmd)
                Dim results As List(Of PSObject) = pipeline.Invoke().ToList()
                ' Each queue is logged with its Identity and MessageCount properties, so an object
                ' that lacks either property throws here.
                results.ForEach(Sub(f) Log.Trace("{0} - {1} items", f.Properties("Identity").Value, f.Properties("MessageCount").Value))
                Return results
            End Using
        Catch ex As Exception
            Throw
        Finally
            If shouldClose AndAlso rs IsNot Nothing Then
                rs.Dispose()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Returns list of receive connectors
    ''' </summary>
    ''' <param name="rs"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetReceiveConnectors(Optional rs As Runspace = Nothing) As List(Of PSObject)
        Log.Trace("Getting list of receive connectors")

        ' Same ownership rule as GetQueue: only a runspace created locally is disposed.
        Dim shouldClose As Boolean = rs Is Nothing

        Try
            If rs Is Nothing Then
                rs = System.Management.Automation.Runspaces.RunspaceFactory.CreateRunspace(CreateRunspaceConfiguration())
                rs.Open()
            End If

            Using pipeline As Pipeline = CreatePipeLine(rs)
                Dim cmd As New System.Management.Automation.Runspaces.Command("Get-ReceiveConnector")
                pipeline.Commands.Add(cmd)
                Dim results As List(Of PSObject) = pipeline.Invoke().ToList()
                Log.Trace("List of receive connectors")
                results.ForEach(Sub(f) Log.Trace(f.Properties("Identity").Value))
                Return results
            End Using
        Catch ex As Exception
            Throw
        Finally
            If shouldClose AndAlso rs IsNot Nothing Then
                rs.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Projects each agent to the string form of its Identity, as GetReceiveConnectorsList does for
    ''' connectors.
    ''' </summary>
    Public Shared Function GetTransportAgentsList(Optional rs As Runspace = Nothing) As List(Of String)
        Dim results As IEnumerable(Of PSObject) = GetTransportAgents(rs)
        Return results.Select(Function(f) f.Properties("Identity").Value.ToString()).ToList()
    End Function

    ''' <summary>
    ''' Returns the CIMailPolicy receive connector
    ''' </summary>
    ''' <param name="rs"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetMailPolicyReceiveConnector(Optional rs As Runspace = Nothing) As PSObject
        Dim results As List(Of PSObject) = GetReceiveConnectors(rs)
        ' The first pass looks for an Identity equal to the constant, ignoring case.
        Dim ret = results.FirstOrDefault(Function(f) String.Compare(f.Properties("Identity").Value.ToString(), ReceiveConnectorIdentity, True) = 0)
        ' If there is no exact match, it falls back to a case-sensitive substring match; an
        ' identity such as "HOST01\CIMailPolicyReceiverConnector" is found by this second pass.
        ret = If(ret Is Nothing, results.FirstOrDefault(Function(f) f.Properties("Identity").Value.ToString().Contains(ReceiveConnectorIdentity)), ret)
        Return ret
    End Function


    ''' <summary>
    ''' Returns the CIMailPolicy transport agent
    ''' </summary>
    ''' <param name="rs"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetMailPolicyTransportAgent(Optional rs As Runspace = Nothing) As PSObject
        Dim results As IEnumerable(Of PSObject) = GetTransportAgents(rs)
        ' Unlike the connector lookup, this uses only an exact, case-sensitive match and has no
        ' substring fallback.
        Return results.FirstOrDefault(Function(f) f.Properties("Identity").Value.ToString() = TransportAgentIdentity)
    End Function

    ''' <summary>
    ''' Return list of EmailAddressPolicy
    ''' </summary>
    ''' <param name="rs"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetEmailAddressPolicy(Optional rs As Runspace = Nothing) As IEnumerable(Of PSObject)
        Log.Trace("Getting list of Email Address Policy")

        ' The same create-if-missing, dispose-if-created runspace pattern is used by every cmdlet
        ' wrapper below.
        Dim shouldClose As Boolean = rs Is Nothing

        Try


            If rs Is Nothing Then
                rs = System.Management.Automation.Runspaces.RunspaceFactory.CreateRunspace(CreateRunspaceConfiguration())
                rs.Open()
            End If

            Using pipeline As Pipeline = CreatePipeLine(rs)
                Dim cmd As New System.Management.Automation.Runspaces.Command("Get-EmailAddressPolicy")
                pipeline.Commands.Add(cmd)
                Dim results As List(Of PSObject) = pipeline.Invoke().ToList()
                Return results
            End Using
        Catch ex As Exception
            Throw
        Finally
            If shouldClose AndAlso rs IsNot Nothing Then
                rs.Dispose()
                rs = Nothing
            End If
        End Try

    End Function
    ''' <summary>
    ''' Returns list of transport agents
    ''' </summary>
    ''' <param name="rs"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetTransportAgents(Optional rs As Runspace = Nothing) As IEnumerable(Of PSObject)
        Log.Trace("Getting list of transport agents")

        Dim shouldClose As Boolean = rs Is Nothing

        Try


            If rs Is Nothing Then
                rs = System.Management.Automation.Runspaces.RunspaceFactory.CreateRunspace(CreateRunspaceConfiguration())
                rs.Open()
            End If

            Using pipeline As Pipeline = CreatePipeLine(rs)
                Dim cmd As New System.Management.Automation.Runspaces.Command("Get-TransportAgent")
                pipeline.Commands.Add(cmd)
                Dim results As List(Of PSObject) = pipeline.Invoke().ToList()
                Log.Trace("List of transport agents")
                results.ForEach(Sub(f) Log.Trace(f.Properties("Identity").Value))
                Return results
            End Using
        Catch ex As Exception
            Throw
        Finally
            If shouldClose AndAlso rs IsNot Nothing Then
                rs.Dispose()
                rs = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' Uninstall agent
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub UninstallTransportAgent(Optional rs As Runspace = Nothing)
        Log.Trace("Uninstalling transport agent from Exchange")
        ' The service restart in Finally runs whether or not the agent was present and whether or
        ' not the uninstall threw; StartService does nothing if the service is already running.
        Dim shouldClose As Boolean = rs Is Nothing

        Try

            If rs Is Nothing Then
                rs = System.Management.Automation.Runspaces.RunspaceFactory.CreateRunspace(CreateRunspaceConfiguration())
                rs.Open()
            End If

            Dim list = GetTransportAgentsList()
            If list.Any(Function(f) f = TransportAgentIdentity) Then
                ' Transport is stopped only when the agent is listed, and before
                ' Uninstall-TransportAgent runs.
                StopService("msexchangetransport")
                Using pipeline As Pipeline = CreatePipeLine(rs)
                    Dim cmd As New System.Management.Automation.Runspaces.Command("Uninstall-TransportAgent")
                    cmd.Parameters.Add("Identity", TransportAgentIdentity)
                    ' Confirm set to False suppresses the interactive confirmation prompt, which
                    ' cannot be answered in a hosted runspace.
                    cmd.Parameters.Add("Confirm", False)
                    pipeline.Commands.Add(cmd)
                    Dim result = pipeline.Invoke()
                End Using
            End If
        Catch ex As Exception
            Throw
        Finally
            If shouldClose AndAlso rs IsNot Nothing Then
                rs.Dispose()
                rs = Nothing
            End If
            ' Runs after the runspace is disposed, so the service comes back even when an
            ' exception is propagating.
            StartService("msexchangetransport")
        End Try
    End Sub

    ''' <summary>
    ''' Enables the CIMailPolicy transport agent
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub EnableTransportAgent(Optional rs As Runspace = Nothing)
        Dim shouldClose As Boolean = rs Is Nothing
        Try


            If rs Is Nothing Then
                rs = System.Management.Automation.Runspaces.RunspaceFactory.CreateRunspace(CreateRunspaceConfiguration())
                rs.Open()
            End If

            ' When the agent is not installed, the method returns without restarting transport;
            ' the Finally block still disposes any runspace created here.
            If Not IsTransportAgentExist(rs) Then
                Return
            End If

            Using pipeline As Pipeline = CreatePipeLine(rs)
                Dim cmd As New System.Management.Automation.Runspaces.Command("Enable-TransportAgent")
                cmd.Parameters.Add("Identity", TransportAgentIdentity)
                cmd.Parameters.Add("Confirm", False)
                pipeline.Commands.Add(cmd)
                Dim result = pipeline.Invoke()
            End Using
            ' The open runspace is passed so RestartService can fall back to scripts if
            ' ServiceController cannot restart the service.
            RestartService(rs, "msexchangetransport")
        Catch ex As Exception
            Throw
        Finally
            If shouldClose AndAlso rs IsNot Nothing Then
                rs.Dispose()
                rs = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Disables the CIMailPolicy transport agent
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub DisableTransportAgent(Optional rs As Runspace = Nothing)
        Dim shouldClose As Boolean = rs Is Nothing
        Try

            If rs Is Nothing Then
                rs = System.Management.Automation.Runspaces.RunspaceFactory.CreateRunspace(CreateRunspaceConfiguration())
                rs.Open()
            End If

            ' Same early return as EnableTransportAgent: nothing is changed or restarted when the
            ' agent is absent.
            If Not IsTransportAgentExist(rs) Then
                Return
            End If

            Using pipeline As Pipeline = CreatePipeLine(rs)
                Dim cmd As New System.Management.Automation.Runspaces.Command("Disable-TransportAgent")
                cmd.Parameters.Add("Identity", TransportAgentIdentity)
                cmd.Parameters.Add("Confirm", False)
                pipeline.Commands.Add(cmd)
                Dim result = pipeline.Invoke()
            End Using
            RestartService(rs, "msexchangetransport")
        Catch ex As Exception
            Throw
        Finally
            If shouldClose AndAlso rs IsNot Nothing Then
                rs.Dispose()
                rs = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Creates a runspace when none is supplied, because RestartService's script fallback needs an
    ''' open one.
    ''' </summary>
    Public Shared Sub RestartMsExchangeTransport(Optional rs As Runspace = Nothing)
        Dim shouldClose As Boolean = rs Is Nothing
        Try

            If rs Is Nothing Then
                rs = System.Management.Automation.Runspaces.RunspaceFactory.CreateRunspace(CreateRunspaceConfiguration())
                rs.Open()
            End If

            RestartService(rs, "msexchangetransport")
        Catch ex As Exception
            Throw
        Finally
            If shouldClose AndAlso rs IsNot Nothing Then
                rs.Dispose()
                rs = Nothing
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Installs the CIMailPolicy custom transport agent into exchange
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub InstallTransportAgent(factory As String, assemblyPath As String, Optional rs As Runspace = Nothing)
        Dim shouldClose As Boolean = rs Is Nothing
        Try
            ' Transport is stopped before the runspace is even created, and the Finally block
            ' starts it again, so every exit path, including a failed install, tries to bring the
            ' service back.
            StopService("msexchangetransport")

            If rs Is Nothing Then
                rs = System.Management.Automation.Runspaces.RunspaceFactory.CreateRunspace(CreateRunspaceConfiguration())
                rs.Open()
            End If

            Using pipeline As Pipeline = CreatePipeLine(rs)
                Dim cmd As New System.Management.Automation.Runspaces.Command("Install-TransportAgent")
                ' The agent is registered under TransportAgentIdentity, the name all later lookups
                ' and Enable, Disable and Uninstall calls depend on.
                cmd.Parameters.Add("Name", TransportAgentIdentity)
                cmd.Parameters.Add("TransportAgentFactory", factory)
                cmd.Parameters.Add("AssemblyPath", assemblyPath)
                pipeline.Commands.Add(cmd)
                Dim result = pipeline.Invoke()
            End Using
            ' Enable runs in a second pipeline only after Install-TransportAgent returns; if the
            ' install throws, enable is skipped and the exception propagates after Finally.
            Using pipeline As Pipeline = CreatePipeLine(rs)
                Dim cmd As New System.Management.Automation.Runspaces.Command("Enable-TransportAgent")
                cmd.Parameters.Add("Identity", TransportAgentIdentity)
                pipeline.Commands.Add(cmd)
                Dim result = pipeline.Invoke()
            End Using
        Catch ex As Exception
            Throw
        Finally
            If shouldClose AndAlso rs IsNot Nothing Then
                rs.Dispose()
                rs = Nothing
            End If
            ' Runs after disposal and regardless of outcome, mirroring the stop at the start of
            ' the method.
            StartService("msexchangetransport")
        End Try
    End Sub

    ''' <summary>
    ''' Installs the CIMailPolicy receive connector
    ''' </summary>
    ''' <param name="port">The TCP port to receive SMTP relayed emails on</param>
    ''' <remarks></remarks>
    Public Shared Sub NewReceiveConnector(port As Integer, Optional rs As Runspace = Nothing)
        ' The existing connector is removed first and then created again, so calling this
        ' repeatedly replaces the connector rather than adding duplicates.
        Dim shouldClose As Boolean = rs Is Nothing
        Try


            If rs Is Nothing Then
                rs = System.Management.Automation.Runspaces.RunspaceFactory.CreateRunspace(CreateRunspaceConfiguration())
                rs.Open()
            End If

            ' sometimes the receive connector is incorrect so we remove it silently and reinstall it
            RemoveReceiveConnector(rs)

            Dim fqdn = Environment.GetFQDN()
            fqdn = String.Format("{0}", Environment.GetFQDN())

            Using pipeline As Pipeline = CreatePipeLine(rs)
                Dim cmd As New System.Management.Automation.Runspaces.Command("New-ReceiveConnector")
                cmd.Parameters.Add("Name", ReceiveConnectorIdentity)
                cmd.Parameters.Add("Bindings", String.Format("0.0.0.0:{0}", port))
                ' Accepts connections from the whole IPv4 address space.
                cmd.Parameters.Add("RemoteIPRanges", "0.0.0.0-255.255.255.255")
                cmd.Parameters.Add("AuthMechanism", "BasicAuth,Tls")
                cmd.Parameters.Add("Enabled", True)
                cmd.Parameters.Add("Fqdn", fqdn)
                cmd.Parameters.Add("PermissionGroups", "ExchangeServers")
                ' The connector is created on the local machine, named by its DNS host name.
                cmd.Parameters.Add("Server", System.Net.Dns.GetHostName)
                ' The two zero-delay settings are added only when the reported version is 2010 or
                ' higher.
                If Environment.ExchangeVersion >= 2010 Then
                    cmd.Parameters.Add("MaxAcknowledgementDelay", "00:00:00")
                    cmd.Parameters.Add("TarpitInterval", "00:00:00")
                End If

                cmd.Parameters.Add("MaxMessageSize", "200MB")
                'AdminDisplayName is causing the connector to be null ie. Do not use.


                pipeline.Commands.Add(cmd)
                Dim results As List(Of PSObject) = pipeline.Invoke().ToList()

                'This does not return any values or errors therefore we cannot verify the connector has been created!
            End Using

        Catch ex As Exception
            Throw
        Finally
            If shouldClose AndAlso rs IsNot Nothing Then
                rs.Dispose()
                rs = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Uninstalls the CIMailPolicy receive connector
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub RemoveReceiveConnector(Optional rs As Runspace = Nothing)
        ' Returns without running any cmdlet when no matching connector is found; the lookup is
        ' made without passing rs, so it uses its own runspace.
        Dim shouldClose As Boolean = rs Is Nothing
        Try
            If rs Is Nothing Then
                rs = System.Management.Automation.Runspaces.RunspaceFactory.CreateRunspace(CreateRunspaceConfiguration())
                rs.Open()
            End If

            If GetMailPolicyReceiveConnector() Is Nothing Then
                Return
            End If

            Dim fqdn = Environment.GetFQDN()

            Using pipeline As Pipeline = CreatePipeLine(rs)

                Dim cmd As New System.Management.Automation.Runspaces.Command("Remove-ReceiveConnector")
                ' Removal is by the exact constant name, even when the lookup matched only by
                ' substring.
                cmd.Parameters.Add("Identity", ReceiveConnectorIdentity)
                cmd.Parameters.Add("Confirm", False)
                pipeline.Commands.Add(cmd)
                Dim result = pipeline.Invoke()

            End Using
        Catch ex As Exception
            Throw
        Finally
            If shouldClose AndAlso rs IsNot Nothing Then
                rs.Dispose()
                rs = Nothing
            End If
        End Try
    End Sub

    ' Mono lists no services (GetServices throws NotImplementedException): none is found then.
    Private Shared Function FindService(service As String) As ServiceController
        Try
            ' The service name is compared without regard to case, and the first match is
            ' returned.
            Return ServiceController.GetServices().Where(Function(f) String.Compare(f.ServiceName, service, True) = 0).FirstOrDefault()
        Catch ex As NotImplementedException
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Only a Running service is stopped; Stopped returns at once, and any other state, such as a
    ''' pending one, is just logged. Errors, including a wait that exceeds five minutes, are logged
    ''' at Debug and not rethrown.
    ''' </summary>
    Public Shared Sub StopService(service As String)
        Dim winService As ServiceController = FindService(service)
        If winService IsNot Nothing Then
            Try
                If winService.Status = ServiceControllerStatus.Stopped Then
                    Return
                End If

                Log.Debug("Stopping service {0}({1})", service, winService.Status)

                If winService.Status = ServiceControllerStatus.Running Then
                    winService.Stop()
                    ' Blocks for up to five minutes; if the time runs out, an exception is thrown
                    ' and caught below.
                    winService.WaitForStatus(ServiceControllerStatus.Stopped, TimeSpan.FromMinutes(5))
                Else
                    Log.Warn("Service {0} status is {1}", service, winService.Status)
                End If
            Catch ex As Exception
                Log.Debug(ex, "Failed to restart service {0} by ServiceController", service)
            End Try

        Else
            Log.Warn("Service {0} not found in system", service)
        End If
    End Sub

    ''' <summary>
    ''' Mirror of StopService: only a Stopped service is started, Running returns at once, other
    ''' states are logged, and failures are swallowed after logging.
    ''' </summary>
    Public Shared Sub StartService(service As String)
        Dim winService As ServiceController = FindService(service)
        If winService IsNot Nothing Then
            Try
                If winService.Status = ServiceControllerStatus.Running Then
                    Return
                End If

                Log.Debug("Starting service {0}({1})", service, winService.Status)

                If winService.Status = ServiceControllerStatus.Stopped Then
                    winService.Start()
                    winService.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromMinutes(5))
                Else
                    Log.Warn("Service {0} status is {1}", service, winService.Status)
                End If
            Catch ex As Exception
                Log.Debug(ex, "Failed to restart service {0} by ServiceController", service)
            End Try

        Else
            Log.Warn("Service {0} not found in system", service)
        End If
    End Sub

    ''' <summary>
    ''' Restarts via ServiceController first and returns on success. If the service is not found or
    ''' any step throws, it runs Stop-Service and Start-Service scripts in myRunSpace instead.
    ''' </summary>
    Public Shared Sub RestartService(myRunSpace As Runspace, service As String)
        Log.Debug("Restarting service {0}", service)

        Dim winService As ServiceController = FindService(service)
        If winService IsNot Nothing Then
            Try
                Log.Debug("Stopping service {0}", service)
                ' Stop is called without checking the current status; if it throws, control jumps
                ' to the outer catch and then to the script fallback.
                winService.Stop()
                winService.WaitForStatus(ServiceControllerStatus.Stopped, TimeSpan.FromSeconds(300))
                ' Up to five start attempts with a two-second pause between failures, so about
                ' eight seconds of sleeping pass before the fifth failure is rethrown.
                Dim tryCount = 5

                While tryCount > 0
                    Try
                        Log.Debug("Starting service {0}", service)
                        winService.Start()
                        Exit While
                    Catch ex As Exception
                        tryCount -= 1
                        If tryCount <= 0 Then
                            ' The rethrow is caught by the outer handler, which logs it and lets
                            ' execution continue into the script fallback.
                            Throw
                        Else
                            Thread.Sleep(2000)
                        End If
                    End Try
                End While

                ' Waits up to 300 seconds; a timeout also leads to the script fallback.
                winService.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromSeconds(300))
                Return
            Catch ex As Exception
                Log.Debug(ex, "Failed to restart service {0} by ServiceController", service)
            End Try

        Else
            Log.Warn("Service {0} not found in system", service)
        End If

        ' Fallback path: the service is stopped and then started by script in myRunSpace, which
        ' must be non-null and open at this point, e.g. "Stop-Service -Name msexchangetransport -Force".
        Using pipeline As Pipeline = myRunSpace.CreatePipeline()
            Dim cmd As New System.Management.Automation.Runspaces.Command("Stop-Service")
            cmd.Parameters.Add("Name", service)
            cmd.Parameters.Add("-Force")
            ' The script text, not the Command object, is what the pipeline runs; -Force lets the
            ' stop proceed even when other services depend on this one.
            pipeline.Commands.AddScript($"Stop-Service -Name {service} -Force")
            Dim result = pipeline.Invoke()
            LogInvoke(result)
        End Using

        Using pipeline As Pipeline = myRunSpace.CreatePipeline()
            Dim cmd As New System.Management.Automation.Runspaces.Command("Start-Service")
            cmd.Parameters.Add("Name", service)
            cmd.Parameters.Add("-Force")
            ' The start script runs without -Force, for example "Start-Service -Name
            ' msexchangetransport", and its output is written by LogInvoke.
            pipeline.Commands.AddScript($"Start-Service -Name {service}")
            Dim result = pipeline.Invoke()
            LogInvoke(result)
        End Using
    End Sub
End Class
End Namespace
