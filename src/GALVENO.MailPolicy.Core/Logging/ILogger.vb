' Declares log severity levels and the factory and logger contracts through which code obtains a
' logger by type or name and writes formatted messages.
Namespace Logging
<System.Runtime.InteropServices.ComVisible(False)>
Public Enum LogLevel
    Trace
    Debug
    Information
    Warning
    [Error]
    Fatal
    ''' <summary>
    ''' None is 6, above Fatal's 5.
    ''' </summary>
    None
    Info = Information
    Warn = Warning
End Enum
<System.Runtime.InteropServices.ComVisible(False)>
Public Interface ILogFactory
    Function GetLogger(ByVal typeName As String) As ILogger
    Function GetLogger(ByVal type As Type) As ILogger
End Interface
<System.Runtime.InteropServices.ComVisible(False)>
Public Interface ILogger
    Sub LogMessage(ByVal level As LogLevel, ByVal exception As Exception, ByVal format As String, ByVal ParamArray args() As Object)
End Interface
End Namespace
