Imports System.Runtime.CompilerServices
Imports GALVENO.MailPolicy.Core
Imports NLog

''' <summary>
''' Add logging capability for the logging to the Windows EventViewer and Program console
''' </summary>
''' <remarks></remarks>
Public Module Extensions
    <Extension()>
    Public Sub SetLogMessageId(_messageTracker As ItemTracker, processId As String)
        Try
            If _messageTracker.ContainsProperty(processId, "MessageID") Then
                MappedDiagnosticsContext.Set(
                    "messageID", _
                    _messageTracker.GetItemPropertyAs(Of String)(processId, "MessageID"))
            Else
                MappedDiagnosticsContext.Set("messageID", String.Empty)
            End If
        Catch ex As Exception
            'Possible deadlock - message is lost
        End Try
    End Sub

    <Extension()>
    Public Function ProcessTimer(_messageTracker As ItemTracker, processId As String) As Stopwatcher
        Try
            If Not _messageTracker.ContainsProperty(processId, "Timer") Then
                _messageTracker.SetItemProperty(processId, "Timer", _
                                                 New Stopwatcher(Sub(sw) MainService.OnMessageProcessed(processId, sw)))
            End If
            Return _messageTracker.GetItemPropertyAs(Of Stopwatcher)(processId, "Timer")
        Catch ex As Exception
            'This can fail in a race condition situation if a backorder expires at the point in time when we're checking
            ' if we have the key and if we've added it.
            Return Nothing
        End Try
    End Function

End Module
