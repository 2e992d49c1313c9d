' Turns the Exchange transport agent on or off through the Exchange.Powershell helpers and reports
' its state by scanning the list of transport agents. Enable and Disable each log the state read
' back through IsEnabled after the call.
Imports System.Management.Automation
Imports GALVENO.MailPolicy.Core
Imports GALVENO.MailPolicy.Core.Logging

Public Class ExchangeTransportAgentManager
    Implements ITransportAgentManager
    Private Shared Log As ILogger = Core.Logging.LogManager.GetLogger("TransportAgentManager")
    Public Sub Disable() Implements ITransportAgentManager.Disable
        Log.Info("Attempting to disable Transport Agent")
        Exchange.Powershell.DisableTransportAgent(Nothing)
        Log.Info("Transport Agent state: {0}", If(Me.IsEnabled, "Enabled", "Disabled"))
    End Sub

    Public Sub Enable() Implements ITransportAgentManager.Enable
        Log.Info("Attempting to enable GALVENO-Mail-Policy Transport Agent")
        Exchange.Powershell.EnableTransportAgent(Nothing)
        Log.Info("Transport Agent state: {0}", If(Me.IsEnabled, "Enabled", "Disabled"))
    End Sub

    ReadOnly Property IsEnabled As Boolean Implements ITransportAgentManager.IsEnabled
        Get
            Try
                ' The agent is found by the exact Identity "CIMailPolicyAgent". A PowerShell
                ' error, or no matching agent, is logged as a warning and reported as False.
                For Each m In Exchange.Powershell.GetTransportAgents(Nothing)
                    If m.Properties("Identity").Value.ToString() = "CIMailPolicyAgent" Then
                        Return CType(m.Properties("Enabled").Value, Boolean)
                    End If
                Next
            Catch ex As Exception
                Log.Warn(ex, "Failed to get state of GALVENO-Mail-Policy Transport Agent")
                Return False
            End Try
            Log.Warn("Failed to get state of GALVENO-Mail-Policy Transport Agent. Agent is not found in exchange")
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Always returns False and ignores assignments, as does Installed below.
    ''' </summary>
    Public Property Enabled As Boolean Implements ITransportAgentManager.Enabled
        Get
            Return False
        End Get
        Set(value As Boolean)
        End Set
    End Property

    Public Property Installed As Boolean Implements ITransportAgentManager.Installed
        Get
            Return False
        End Get
        Set(value As Boolean)
        End Set
    End Property
End Class
