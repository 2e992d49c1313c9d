' Factory that ignores the requested name or type and returns a new NullLogger on every call.
' LogManager falls back to it when no factory is set.
Namespace Logging
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class NullLoggerFactory
    Implements ILogFactory

    Public Function GetLogger(ByVal typeName As String) As ILogger Implements ILogFactory.GetLogger
        Return New NullLogger
    End Function

    Public Function GetLogger(ByVal type As Type) As ILogger Implements ILogFactory.GetLogger
        Return New NullLogger
    End Function
End Class
End Namespace
