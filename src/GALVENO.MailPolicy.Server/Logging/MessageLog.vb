' Buffers rendered NLog output per message, so the text logged while handling one message can be
' fetched as a block. Write files each event under the mapped diagnostics context key "messageID",
' and GetAndClean hands over that buffer and drops it. The shared Instance is the object both
' sides use. Both methods lock the same dictionary, so the text map and the last-write map change
' together.
Namespace Logging

    Public Class MessageLog
        Inherits NLog.Targets.TargetWithLayout

        Public Shared Instance As MessageLog = New MessageLog

        Dim _logs As New Dictionary(Of String, System.Text.StringBuilder)
        Dim _logsTime As New Dictionary(Of String, DateTime)
        Dim _lastCheck As DateTime = DateTime.Now

        Protected Overrides Sub Write(logEvent As NLog.LogEventInfo)
            Dim messageID As String
            SyncLock _logs
                messageID = NLog.MappedDiagnosticsContext.Get("messageID")
                If Not String.IsNullOrEmpty(messageID) Then
                    If Not _logs.ContainsKey(messageID) Then
                        _logs.Add(messageID, New System.Text.StringBuilder)
                        _logsTime.Add(messageID, DateTime.Now)
                    End If
                    _logs(messageID).AppendLine(Layout.Render(logEvent))
                    _logsTime(messageID) = DateTime.Now
                Else
                    ' Events with no message ID are copied into every open buffer, so shared
                    ' output shows up in each pending message's log.
                    For Each log In _logs
                        log.Value.AppendLine(Layout.Render(logEvent))
                    Next
                End If
            End SyncLock
        End Sub

        Public Function GetAndClean(ByVal messageId As String) As String
            SyncLock _logs
                Dim ret = String.Empty
                If _logs.ContainsKey(messageId) Then
                    ret = _logs(messageId).ToString()
                    _logs.Remove(messageId)
                    _logsTime.Remove(messageId)
                End If
                ' Stale buffers are pruned only here, at most once a minute: any message not
                ' written to for over five minutes is dropped unread.
                If (DateTime.Now.Subtract(_lastCheck).TotalMinutes > 1) Then
                    'empty older than 5
                    Dim remKey = (From f In _logsTime
                                  Where DateTime.Now.Subtract(f.Value).TotalMinutes > 5
                                  Select f.Key).ToList()
                    remKey.ForEach(Sub(f)
                                       _logs.Remove(f)
                                       _logsTime.Remove(f)
                                   End Sub)
                    _lastCheck = DateTime.Now
                End If
                Return ret
            End SyncLock
        End Function


    End Class
End Namespace
