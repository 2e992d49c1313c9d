Imports Autofac
Imports System.IO
Imports GALVENO.MailPolicy.Core
Imports GALVENO.MailPolicy.Core.Logging

''' <summary>
''' The older transport-agent endpoint: the agent hands in the whole message in one call, a
''' MessageProcessor of the provider applies the rules and the message is finalized at once.
''' </summary>
Public Class TransportAgentService
    Implements ITransportAgentService

    Private Shared ReadOnly _log As ILogger = LogManager.GetLogger("TransportAgentService")
    Private ReadOnly _provider As IMessageProcessorProvider
    Private ReadOnly _messageTracker As ItemTracker

    Public Sub New(provider As IMessageProcessorProvider, messageTracker As ItemTracker)
        _provider = provider
        _messageTracker = messageTracker
    End Sub

    Public Function GetState() As TransportAgentServiceState Implements ITransportAgentService.GetState
        ' Demo mode reports LicenseExpired, which ProcessMessage treats as not ready.
        Return If(Settings.Instance.IsDemoMode, TransportAgentServiceState.LicenseExpired, TransportAgentServiceState.Ready)
    End Function

    Public Function ProcessMessage(request As ProcessMessageRequest) As ProcessMessageResponse Implements ITransportAgentService.ProcessMessage
        ' A caller-supplied process id is kept; otherwise a new GUID identifies the message to the
        ' tracker and to FinalizeMessage.
        Dim response As New ProcessMessageResponse With {.ProcessId = If(String.IsNullOrEmpty(request.ProcessID), Guid.NewGuid.ToString(), request.ProcessID)}
        ' When not ready, the state name is returned as the error, and nothing is tracked or
        ' finalized.
        If GetState() <> TransportAgentServiceState.Ready Then
            response.ProcessError = GetState().ToString()
            Return response
        End If
        ' The tracker entry, with its message id, start time and an empty report, is recorded
        ' before processing starts.
        _messageTracker.AddItem(response.ProcessId)
        _messageTracker.SetItemProperty(response.ProcessId, "MessageID", request.MessageId)
        _messageTracker.SetItemProperty(response.ProcessId, "StartProcessTime", DateTime.Now)
        _messageTracker.SetItemProperty(response.ProcessId, "MessageReport", New MessageReport())
        Try
            ' Any failure in parsing or processing is logged and returned as ProcessError instead
            ' of being thrown.
            Dim message = MessageFactory.Create(New MemoryStream(request.Message))
            Return _provider.GetAvailableMessageProcessor().ProcessMessage(response, message, request.Recipients, request.Sender)
        Catch ex As Exception
            _log.Error(ex, "Failed to process message {0}", request.MessageId)
            response.ProcessError = ex.Message
            Return response
        Finally
            ' Runs on success and failure alike, so each tracked message is finalized right after
            ' its one call.
            _provider.FinalizeMessage(response.ProcessId)
        End Try
    End Function

    Public Sub Log(logItem As RemoteLogItem) Implements IRemoteLog.Log
        ' Entries from the agent go to this service's log at their own level, with no exception
        ' attached.
        _log.LogMessage(logItem.LogLevel, Nothing, logItem.Message)
    End Sub
End Class

''' <summary>
''' The type the transport-agent pipe dispatches to: forwards every call to the registered
''' ITransportAgentService.
''' </summary>
Public Class TransportAgentServiceWrapper
    Implements ITransportAgentService

    ''' <summary>
    ''' Resolved once per wrapper instance from the shared lifetime scope, which must already be
    ''' built when the pipe creates a wrapper.
    ''' </summary>
    Private ReadOnly _service As ITransportAgentService = AutofacHostBuilderConfigurator.LifetimeScope.Resolve(Of ITransportAgentService)()

    Public Function GetState() As TransportAgentServiceState Implements ITransportAgentService.GetState
        Return _service.GetState()
    End Function

    Public Function ProcessMessage(request As ProcessMessageRequest) As ProcessMessageResponse Implements ITransportAgentService.ProcessMessage
        Return _service.ProcessMessage(request)
    End Function

    Public Sub Log(logItem As RemoteLogItem) Implements IRemoteLog.Log
        _service.Log(logItem)
    End Sub
End Class
