Imports Microsoft.Win32

Namespace Smtp
    ''' <summary>
    ''' The local IIS SMTP service, known by its service key in the registry.
    ''' </summary>
    Public Class Environment
        Public Const ServiceKey As String = "SYSTEM\CurrentControlSet\Services\SMTPSVC"
        Public Const DefaultQueueDirectory As String = "C:\Inetpub\mailroot\Queue"

        Public Shared ReadOnly Property IsSmtpServerInstalled As Boolean
            Get
                Using key = Registry.LocalMachine.OpenSubKey(ServiceKey)
                    Return key IsNot Nothing
                End Using
            End Get
        End Property

        ''' <summary>
        ''' The service's Queue folder; a QueueDirectory value under the service key (named after
        ''' the metabase property) overrides the default mailroot.
        ''' </summary>
        Public Shared ReadOnly Property QueueDirectory As String
            Get
                Using key = Registry.LocalMachine.OpenSubKey(ServiceKey)
                    Return If(CStr(key?.GetValue("QueueDirectory")), DefaultQueueDirectory)
                End Using
            End Get
        End Property
    End Class
End Namespace
