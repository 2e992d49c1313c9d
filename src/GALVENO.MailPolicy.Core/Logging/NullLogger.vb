' Logger whose LogMessage does nothing. NullLoggerFactory hands it out so callers can log without
' checking for a configured logger.
Namespace Logging
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class NullLogger
    Implements ILogger


    Public Sub LogMessage(ByVal level As LogLevel, ByVal exception As Exception, ByVal format As String, ByVal ParamArray args() As Object) Implements ILogger.LogMessage

    End Sub
End Class
End Namespace
