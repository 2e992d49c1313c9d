''' <summary>
''' Watches the service mailbox for new items and reports them through ThrowLog.
''' </summary>
Public Class sNotifier
    Public Event ThrowLog(ByVal message As String)
    Private WithEvents pollTimer As New Timer With {.Interval = 60000}
    ''' <summary>
    ''' -1 is never a real count, so the first tick always logs.
    ''' </summary>
    Private lastCount As Integer = -1

    Public ReadOnly Property IsRunning As Boolean
        Get
            Return pollTimer.Enabled
        End Get
    End Property

    Public Sub SubscribeService()
        If cWServiceMailbox Is Nothing Then
            RaiseEvent ThrowLog("Notifier: no EWS session.")
            Return
        End If
        pollTimer.Start()
        RaiseEvent ThrowLog("Notifier subscribed.")
        ' The handler is called directly so the first count is logged at once instead of after the
        ' 60-second interval.
        pollTimer_Tick(Me, EventArgs.Empty)
    End Sub

    Private Sub pollTimer_Tick(sender As Object, e As EventArgs) Handles pollTimer.Tick
        ' cWServiceMailbox is not checked here; this relies on SubscribeService having found a
        ' session before starting the timer.
        Dim count = cWServiceMailbox.Service_Template_List_All("_ci-mail-policy-settingfile_").Count
        If count <> lastCount Then RaiseEvent ThrowLog("Notifier: " & count & " setting items in the service mailbox.")
        lastCount = count
    End Sub
End Class
