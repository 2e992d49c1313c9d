Namespace Smtp
    ''' <summary>
    ''' Sends messages and reports through the local IIS SMTP service.
    ''' </summary>
    Public Class SmtpMessageSenderFactory
        Implements IMessageSenderFactory

        Public Const SmtpPort As Integer = 25

        Public Function GetMessageSender() As IMessageSender Implements IMessageSenderFactory.GetMessageSender
            ' Each call builds a new sender for localhost port 25. The credentials are read from
            ' Settings at call time.
            Return New SmtpSender("localhost", SmtpPort, Settings.Instance.SchemaUser, Settings.Instance.SchemaUserPassword)
        End Function

        Public Function GetReportMessageSender() As IMessageSender Implements IMessageSenderFactory.GetReportMessageSender
            ' Reports take the same route, each through its own new instance.
            Return GetMessageSender()
        End Function
    End Class
End Namespace
