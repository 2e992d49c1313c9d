' Logger that appends each message as one line to a StringBuilder, formatted by
' LogManager.SafeFormat. When an exception is passed, the text from
' LogManager.FormatExceptionString follows on a new line. ToString returns everything logged so
' far.
Namespace Logging
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class StringBuilderLog
    Implements ILogger

    Private ReadOnly _builder As System.Text.StringBuilder

    ''' <summary>
    ''' Holds the caller's builder by reference, so a caller that passes its own builder sees
    ''' entries as they are written.
    ''' </summary>
    Public Sub New(ByVal builder As System.Text.StringBuilder)
        _builder = builder
    End Sub

    Public Sub New()
        MyClass.New(New System.Text.StringBuilder)
    End Sub

    Public Sub LogMessage(ByVal level As LogLevel, ByVal exception As Exception, ByVal format As String, ByVal ParamArray args() As Object) Implements ILogger.LogMessage
        Dim message As String = String.Format("{0}  {1}", level, LogManager.SafeFormat(format, args))
        If exception IsNot Nothing Then
            message += Environment.NewLine + LogManager.FormatExceptionString(exception)
        End If
        _builder.AppendLine(message)
    End Sub

    Public Overrides Function ToString() As String
        Return _builder.ToString()
    End Function

End Class
End Namespace
