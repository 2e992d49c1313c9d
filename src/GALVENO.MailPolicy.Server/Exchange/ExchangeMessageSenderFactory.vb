' Supplies the senders that put mail back into Exchange: an SMTP sender aimed at the local receive
' connector, and a pickup sender for the local Exchange server found in Active Directory.
' GetMessageSender combines both in an ExchangeHybridMessageSender. The receive connector found by
' the PowerShell lookup is cached in a shared field across all factory instances.
Namespace Exchange
Public Class ExchangeMessageSenderFactory
    Implements IMessageSenderFactory

    Private _adControllerFactory As IADControllerFactory
    Private Shared Log As Core.Logging.ILogger = Core.Logging.LogManager.GetLogger("ExchangeMessageSenderFactory")
    ''' <summary>
    ''' This stays Nothing until a lookup succeeds, so a failed lookup is retried on the next call.
    ''' </summary>
    Private Shared _connector As Management.Automation.PSObject = Nothing

    Public Sub New(adControllerFactory As IADControllerFactory)
        _adControllerFactory = adControllerFactory
    End Sub


    Public Function GetMessageSender() As IMessageSender Implements IMessageSenderFactory.GetMessageSender

        ' GetReportMessageSender throws when the local server is not in Active Directory, so this
        ' call throws too.
        Return New ExchangeHybridMessageSender(GetSmtpMessageSender, GetReportMessageSender)

    End Function

    Private Function GetSmtpMessageSender() As IMessageSender


        Dim connector = _connector
        If connector Is Nothing Then
            connector = Exchange.Powershell.GetMailPolicyReceiveConnector(Nothing)
        End If

        If connector Is Nothing Then
            Try
                Log.Warn("Receiver connector not found. Trying re-create")
                ' A failed re-create is only logged, and the connector then stays Nothing.
                Exchange.Powershell.NewReceiveConnector(Settings.Instance.ReceiveConnectorPort, Nothing)
                connector = Exchange.Powershell.GetMailPolicyReceiveConnector(Nothing)
            Catch ex As Exception
                Log.Warn(ex, "Failed to re-create connection")
            End Try

        End If
        _connector = connector

        ' Both branches build the same sender, so the connector affects only the cache and the
        ' re-create attempt.
        If Not connector Is Nothing Then
            Return New ExchangeSMTPSender2("localhost", Settings.Instance.ReceiveConnectorPort, Settings.Instance.SchemaUser, Settings.Instance.SchemaUserPassword)
        Else
            Return New ExchangeSMTPSender2("localhost", Settings.Instance.ReceiveConnectorPort, Settings.Instance.SchemaUser, Settings.Instance.SchemaUserPassword)

        End If

    End Function

    Public Function GetReportMessageSender() As IMessageSender Implements IMessageSenderFactory.GetReportMessageSender

        Dim adController = _adControllerFactory.GetADController
        For Each exchangeServer In adController.GetDomainExchangeServers
            ' Names are compared case-insensitively with the local machine name, and the first
            ' match wins. The cast below throws if that entry is not an ADExchangeServer2007.
            If exchangeServer.Name.ToLower = System.Environment.MachineName.ToLower Then
                Return New Exchange2007PickupMessageSender(adController, CType(exchangeServer, Core.ActiveDirectory.ADExchangeServer2007))
            End If
        Next

        Throw New Core.ActiveDirectory.ActiveDirectoryException("Failed to find local exchange server in Active Directory")

    End Function

End Class
End Namespace
