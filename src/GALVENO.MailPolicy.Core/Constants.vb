' Header names shared by the mail policy code: the standard Message-ID header and three custom
' mail policy headers.
Imports System.Runtime.InteropServices

<ComVisible(False)>
Public Class Constants
    'General constants
    Public Const MessageId As String = "Message-ID"
    Public Const MailPolicyHeader As String = "X-GALVENO-MailPolicy-Key"
    Public Const MailPolicySenderHeader As String = "X-GALVENO-MailPolicy-Sender"
    Public Const MailPolicyAllowProcessHeader As String = "X-GALVENO-MailPolicy-AllowProcess"

End Class
