' Two connectors, each handing out a named-pipe client for one service after checking that the
' client responds. Under the base class lock, GetRemoteService makes up to five attempts: reuse or
' create the client, call a cheap operation on it, and on any exception dispose and drop the
' client so the next attempt starts fresh. If all five fail, Nothing is returned instead of an
' exception, so callers must check the result.
Imports System.Runtime.InteropServices
Imports System.ServiceModel
Imports GALVENO.MailPolicy.Exchange

<ComVisible(False)>
Public Class MessageServiceConnector
    Inherits RemoteServiceConnector(Of IMessageProcessorService)

    Public Overrides Function GetRemoteService() As IMessageProcessorService
        SyncLock _syncRoot
            ' Serves only as a retry counter; i is never read, and there is no delay between
            ' attempts.
            For i As Integer = 5 To 1 Step -1
                Try
                    If _remoteObject Is Nothing Then
                        _remoteObject = New NamedPipeServiceClient(Of IMessageProcessorService)("MessageProcessorService")
                    End If

                    _remoteObject.Client.Ping()
                    Return _remoteObject.Client
                Catch ex As Exception
                    If _remoteObject IsNot Nothing Then
                        _remoteObject.Dispose()
                        _remoteObject = Nothing
                    End If
                End Try
            Next
            Return Nothing
        End SyncLock
    End Function

End Class


<ComVisible(False)>
Public Class MailPolicyConnector
    Inherits RemoteServiceConnector(Of ITransportAgentService)

    Public Overrides Function GetRemoteService() As ITransportAgentService
        SyncLock _syncRoot
            For i As Integer = 5 To 1 Step -1
                Try
                    If _remoteObject Is Nothing Then
                        _remoteObject = New NamedPipeServiceClient(Of ITransportAgentService)("TransportAgentService")
                    End If

                    ' GetState plays the liveness-check role that Ping plays for the message
                    ' service; its result is ignored.
                    _remoteObject.Client.GetState()
                    Return _remoteObject.Client
                Catch ex As Exception
                    If _remoteObject IsNot Nothing Then
                        _remoteObject.Dispose()
                        _remoteObject = Nothing
                    End If
                End Try
            Next
            Return Nothing
        End SyncLock
    End Function

End Class
