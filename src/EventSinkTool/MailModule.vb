Imports EventSinkTool.RegEv

Module MailModule

    Sub Main()
        Try
            If My.Application.CommandLineArgs.Count = 0 Then
                Return
            End If

            ' Lowercasing makes the switch case-insensitive, so "/LIST" and "/list" both match.
            Dim command As String = My.Application.CommandLineArgs(0).ToLower()

            If command = "/list" Then
                ListEventSinks()
            ElseIf command = "/state" Then
                GetEventSinkState()
            ElseIf command = "/enable" Then
                EnableEventSink()
            ElseIf command = "/disable" Then
                DisableEventSink()
            ElseIf command = "/install" Then
                InstallEventSink()
            ElseIf command = "/uninstall" Then
                UninstallEventSink()
            End If
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try
    End Sub

    Public Sub ListEventSinks()
        Dim sinkRegistry As New RegEv.RegEv()
        For Each srcType As SourceType In sinkRegistry.GetInstalledSinksInfo()
            For Each src As Source In srcType.Sources
                For Each bind As BindingSource In src.Bindings
                    Dim cols As New List(Of String)()
                    cols.Add(srcType.Name)
                    cols.Add(src.Name)
                    cols.Add(bind.Name)
                    cols.Add(bind.SinkClass)
                    cols.Add(bind.EventName)
                    ' Enabled is already text, so it is printed exactly as stored.
                    cols.Add(bind.Enabled)
                    Console.WriteLine(String.Join("; ", cols.ToArray()))
                Next
            Next
        Next
    End Sub

    Public Sub GetEventSinkState()
        Dim sinkRegistry As New RegEv.RegEv()
        For Each srcType As SourceType In sinkRegistry.GetInstalledSinksInfo()
            For Each src As Source In srcType.Sources
                For Each bind As BindingSource In src.Bindings
                    ' A match needs argument 2 to equal SinkClass ignoring case, and argument 1 to
                    ' equal Name. The Name test turns the Boolean result into text and compares it
                    ' with "True", so Name "X" against argument "X" gives "True" and matches.
                    If String.Compare(bind.SinkClass, My.Application.CommandLineArgs(2), True) = 0 AndAlso String.Compare(CStr(bind.Name = My.Application.CommandLineArgs(1)), CStr(True)) = 0 Then
                        ' Only the exact text "True" counts as enabled; any other stored value
                        ' prints Disabled.
                        If bind.Enabled = "True" Then
                            Console.WriteLine("Enabled")
                        Else
                            Console.WriteLine("Disabled")
                        End If
                        ' The first matching binding decides the result, so later duplicates are
                        ' ignored.
                        Return
                    End If
                Next
            Next
        Next
        ' Reached when no binding matches, including when nothing is installed.
        Console.WriteLine("Unknown")
    End Sub

    Public Sub EnableEventSink()
        Dim sinkRegistry As New RegEv.RegEv()
        ' Arguments 1 to 3 are required; if one is missing, the indexer throws before OK is
        ' printed and Main prints the error.
        sinkRegistry.SetSinkEnabled(My.Application.CommandLineArgs(1), My.Application.CommandLineArgs(2), My.Application.CommandLineArgs(3), "", "True")
        Console.WriteLine("OK")
    End Sub

    Public Sub DisableEventSink()
        Dim sinkRegistry As New RegEv.RegEv()
        sinkRegistry.SetSinkEnabled(My.Application.CommandLineArgs(1), My.Application.CommandLineArgs(2), My.Application.CommandLineArgs(3), "", "False")
        Console.WriteLine("OK")
    End Sub

    Public Sub InstallEventSink()
        Dim sinkRegistry As New RegEv.RegEv()
        ' Needs arguments 1 to 5; the fourth and sixth parameters are always passed as empty
        ' strings.
        sinkRegistry.RegisterSink(My.Application.CommandLineArgs(1), My.Application.CommandLineArgs(2), My.Application.CommandLineArgs(3), "", My.Application.CommandLineArgs(4), "", My.Application.CommandLineArgs(5))
        Console.WriteLine("OK")
    End Sub

    Public Sub UninstallEventSink()
        Dim sinkRegistry As New RegEv.RegEv()
        sinkRegistry.UnregisterSink(My.Application.CommandLineArgs(1), My.Application.CommandLineArgs(2), My.Application.CommandLineArgs(3), "")
        Console.WriteLine("OK")
    End Sub
End Module
