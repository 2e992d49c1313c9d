' Central logging entry point. It holds one shared ILogFactory that callers get loggers from, plus
' formatting helpers that loggers such as StringBuilderLog use to build their text. Setting
' LogFactory raises LogFactoryChanged. Until a factory is set, each read of LogFactory hands out a
' new NullLoggerFactory, so GetLogger returns loggers that silently discard everything.
Namespace Logging
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class LogManager

    ''' <summary>
    ''' Event raised when the log factory has been modified
    ''' </summary>
    Public Shared Event LogFactoryChanged()

    Private Shared _logFactory As ILogFactory

    ''' <summary>
    ''' Formats without throwing. A Nothing argument array returns the format unchanged. A bad
    ''' format or mismatched arguments keeps the raw format and appends the exception message after
    ''' a "[clf]" marker. For example, "{1}" with one argument yields "{1} [clf](...)". Calling with
    ''' no arguments passes an empty array, not Nothing, so "{0}" still fails and gets the marker.
    ''' </summary>
    Public Shared Function SafeFormat(ByVal format As String, ByVal ParamArray args() As Object) As String
        If args Is Nothing Then Return format
        Dim returnVal As String = format
        Try
            returnVal = String.Format(format, args)
        Catch ex As Exception
            returnVal += String.Format(" [clf]({0})", ex.Message)
        End Try

        Return returnVal

    End Function

    ''' <summary>
    ''' Walks the exception and, unless includeInnerException is False, each InnerException in turn.
    ''' For each one it writes the type and message, and optionally the source, stack trace and Data
    ''' entries. Each level is indented two more spaces, so the third exception in a chain gets four
    ''' spaces.
    ''' </summary>
    Public Shared Function FormatExceptionString(ByVal ex As Exception, Optional ByVal includeInnerException As Boolean = True, Optional ByVal includeStackTrace As Boolean = True, Optional ByVal includeSource As Boolean = True) As String

        Dim result As New System.Text.StringBuilder()
        Dim count As Integer = 0

        While Not ex Is Nothing

            Dim padding As String = String.Empty.PadRight(count)
            result.AppendLine(padding + String.Format("*** Exception Information ***", ex.GetType()))
            result.AppendLine(padding + String.Format("{0}", ex.GetType()))
            result.AppendLine(padding + String.Format("Message     : {0}", ex.Message))
            If includeSource Then
                result.AppendLine(padding + String.Format("Source      : {0}", ex.Source))
            End If

            If includeStackTrace Then
                result.AppendLine(padding + String.Format("Stack trace : {0}", ex.StackTrace))
            End If

            If Not ex.Data Is Nothing AndAlso ex.Data.Count > 0 Then
                result.AppendLine(padding + String.Format("Exception data:"))
                For Each pair As DictionaryEntry In ex.Data
                    result.AppendLine(padding + String.Format(" Name: {0}. Value: {1}.", pair.Key, pair.Value))
                Next
            End If

            count += 2

            ' Checked after the indent grows, so with inner exceptions turned off only the
            ' outermost exception is written.
            If Not includeInnerException Then Exit While

            ex = ex.InnerException
        End While

        Return result.ToString()

    End Function


    Public Shared Function GetLogger(ByVal typeName As String) As ILogger
        Return LogFactory.GetLogger(typeName)
    End Function

    Public Shared Function GetLogger(ByVal type As Type) As ILogger
        Return LogFactory.GetLogger(type)
    End Function

    Public Shared Property LogFactory() As ILogFactory
        Get
            ' The fallback is built fresh on each read and never stored, so _logFactory stays
            ' Nothing until a setter assigns it.
            If _logFactory Is Nothing Then
                Return New NullLoggerFactory
            End If
            Return _logFactory
        End Get
        Set(ByVal value As ILogFactory)
            _logFactory = value
            ' Handlers run on every set, even when the value is unchanged or Nothing.
            RaiseEvent LogFactoryChanged()
        End Set
    End Property

End Class
End Namespace
