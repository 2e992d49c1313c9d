Imports GALVENO.MailPolicy.Core.Logging

Namespace Exchange
    ''' <summary>
    ''' Installs the Exchange transport agent from its assembly and switches it; the switching is
    ''' ExchangeTransportAgentManager's.
    ''' </summary>
    Public Class AgentManager
        Implements ITransportAgentManager

        ''' <summary>
        ''' The agent factory class inside the transport agent assembly (Settings.AgentPath).
        ''' </summary>
        Public Const TransportAgentFactory As String = "GALVENO.MailPolicy.TransportAgent.CIMailPolicyAgentFactory"
        Private Shared ReadOnly Log As ILogger = LogManager.GetLogger("TransportAgentManager")
        Private ReadOnly _switch As New ExchangeTransportAgentManager

        ''' <summary>
        ''' Registers the agent again from the given assembly, replacing an installed one; a missing
        ''' assembly leaves the installed agent alone.
        ''' </summary>
        Public Shared Sub Build(assemblyPath As String)
            Log.Info("Registering transport agent {0} from {1}", TransportAgentFactory, assemblyPath)
            If Not IO.File.Exists(assemblyPath) Then Throw New IO.FileNotFoundException("Transport agent assembly not found", assemblyPath)
            Powershell.UninstallTransportAgent()
            Powershell.InstallTransportAgent(TransportAgentFactory, assemblyPath)
        End Sub

        ''' <summary>
        ''' Reads False when the shell can't be reached. Setting True installs and enables the agent.
        ''' </summary>
        Public Property Installed As Boolean Implements ITransportAgentManager.Installed
            Get
                Try
                    Return Powershell.IsTransportAgentExist()
                Catch ex As Exception
                    Log.Warn(ex, "Failed to look up the transport agent")
                    Return False
                End Try
            End Get
            Set(value As Boolean)
                If value = Installed Then Return
                If value Then
                    Log.Info("Installing transport agent from {0}", Settings.AgentPath)
                    Powershell.InstallTransportAgent(TransportAgentFactory, Settings.AgentPath)
                Else
                    Log.Info("Uninstalling transport agent")
                    Powershell.UninstallTransportAgent()
                End If
            End Set
        End Property

        Public Property Enabled As Boolean Implements ITransportAgentManager.Enabled
            Get
                Return IsEnabled
            End Get
            Set(value As Boolean)
                If value Then Enable() Else Disable()
            End Set
        End Property

        Public ReadOnly Property IsEnabled As Boolean Implements ITransportAgentManager.IsEnabled
            Get
                Return _switch.IsEnabled
            End Get
        End Property

        Public Sub Enable() Implements ITransportAgentManager.Enable
            _switch.Enable()
        End Sub

        Public Sub Disable() Implements ITransportAgentManager.Disable
            _switch.Disable()
        End Sub
    End Class
End Namespace
