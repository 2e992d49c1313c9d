' Drives an external command-line tool that reports, enables, disables, installs and uninstalls
' sinks. Each public method gets a fresh ProcessStartInfo from GetProcessInfo, sets a verb with
' arguments quoted by QuoteArgument, and runs the tool through RunTool. It then judges the tool's
' captured standard output by its prefix. The state query expects "Enabled" or "Disabled", the
' other calls expect "OK", and any other output is raised as an exception that carries the raw
' text.
Imports System.Text.RegularExpressions

Namespace Smtp
    Class EventSinkHelper
        ''' <summary>
        ''' Path of the executable started on every call; set once by the constructor.
        ''' </summary>
        Private _toolPath As String

        Public Sub New(ByVal toolPath As String)
            _toolPath = toolPath
        End Sub

        Public Function IsEnabledSink(ByVal sinkName As String, ByVal sinkClass As String) As Boolean
            Dim pStartInfo As ProcessStartInfo = GetProcessInfo()

            pStartInfo.Arguments = String.Format("/state {0} {1}", QuoteArgument(sinkName), QuoteArgument(sinkClass))

            Dim result As String = RunTool(pStartInfo)

            ' Only the prefix is checked, so trailing text such as a newline is ignored, while
            ' empty output falls through to the exception.
            If result.StartsWith("Enabled") Then
                Return True
            ElseIf result.StartsWith("Disabled") Then
                Return False
            Else
                Throw New Exception("Failed to get sink state. Result:" + result)
            End If
        End Function

        Public Sub EnableSink(ByVal instance As String, ByVal sinkCategory As String, ByVal sinkName As String)
            Dim pStartInfo As ProcessStartInfo = GetProcessInfo()

            pStartInfo.Arguments = String.Format("/enable {0} {1} {2}", QuoteArgument(instance), QuoteArgument(sinkCategory), QuoteArgument(sinkName))

            Dim result As String = RunTool(pStartInfo)

            If result.StartsWith("OK") Then
                Return
            Else
                Throw New Exception("Failed to enable sink. Result:" + result)
            End If
        End Sub

        Public Sub DisableSink(ByVal instance As String, ByVal sinkCategory As String, ByVal sinkName As String)
            Dim pStartInfo As ProcessStartInfo = GetProcessInfo()

            pStartInfo.Arguments = String.Format("/disable {0} {1} {2}", QuoteArgument(instance), QuoteArgument(sinkCategory), QuoteArgument(sinkName))

            Dim result As String = RunTool(pStartInfo)

            If result.StartsWith("OK") Then
                Return
            Else
                Throw New Exception("Failed to disable sink. Result:" + result)
            End If
        End Sub

        Public Sub InstallSink(ByVal instance As String, ByVal sinkCategory As String, ByVal sinkName As String, ByVal sinkClass As String, ByVal sinkPriority As String)
            Dim pStartInfo As ProcessStartInfo = GetProcessInfo()

            ' The priority is passed as text exactly as given, after quoting.
            pStartInfo.Arguments = String.Format("/install {0} {1} {2} {3} {4}", QuoteArgument(instance), QuoteArgument(sinkCategory), QuoteArgument(sinkName), QuoteArgument(sinkClass), QuoteArgument(sinkPriority))

            Dim result As String = RunTool(pStartInfo)

            If result.StartsWith("OK") Then
                Return
            Else
                Throw New Exception("Failed to install sink. Result:" + result)
            End If
        End Sub

        Public Sub UninstallSink(ByVal instance As String, ByVal sinkCategory As String, ByVal sinkName As String)
            Dim pStartInfo As ProcessStartInfo = GetProcessInfo()

            pStartInfo.Arguments = String.Format("/uninstall {0} {1} {2}", QuoteArgument(instance), QuoteArgument(sinkCategory), QuoteArgument(sinkName))

            Dim result As String = RunTool(pStartInfo)

            If result.StartsWith("OK") Then
                Return
            Else
                Throw New Exception("Failed to uninstall sink. Result:" + result)
            End If
        End Sub

        ''' <summary>
        ''' Runs the tool, waits for it to end and gives its output. ReadToEnd waits until the
        ''' tool closes its output.
        ''' </summary>
        Private Shared Function RunTool(ByVal pStartInfo As ProcessStartInfo) As String
            Using proc As Process = Process.Start(pStartInfo)
                ' Output is read before waiting because the tool could block on a full redirected
                ' pipe if nobody drained it.
                Dim result As String = proc.StandardOutput.ReadToEnd()
                proc.WaitForExit()
                Return result
            End Using
        End Function

        Private Function GetProcessInfo() As ProcessStartInfo
            Dim pStartInfo As New ProcessStartInfo(_toolPath)

            ' Shell execution has to be off for standard output to be redirected; standard error
            ' is not captured.
            pStartInfo.UseShellExecute = False
            pStartInfo.CreateNoWindow = True
            pStartInfo.RedirectStandardOutput = True

            Return pStartInfo
        End Function

        ''' <summary>
        ''' Wraps the value in double quotes so the tool receives it as one argument, even when it
        ''' contains spaces, quotes or backslashes.
        ''' </summary>
        Private Shared Function QuoteArgument(ByVal value As String) As String
            ' A null value becomes an empty quoted argument, so the later arguments keep their
            ' positions.
            If value Is Nothing Then Return """"""

            ' Doubles any backslashes before a quote and escapes the quote, so say "hi" becomes
            ' say \"hi\".
            Dim escaped As String = Regex.Replace(value, "(\\*)""", "$1$1\""")
            ' Trailing backslashes are doubled so they do not escape the closing quote added next;
            ' C:\dir\ becomes "C:\dir\\".
            escaped = Regex.Replace(escaped, "(\\+)$", "$1$1")

            Return """" & escaped & """"
        End Function
    End Class
End Namespace
