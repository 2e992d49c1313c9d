' Stand-in for System.Management.Automation.Runspaces: runspaces and pipelines that hand their commands to the Exchange shell stand-in.
Imports System.Collections.ObjectModel
Imports System.Text.RegularExpressions

Namespace System.Management.Automation.Runspaces

    Public NotInheritable Class RunspaceConfiguration
        Friend ReadOnly SnapIns As New List(Of String)

        Private Sub New()
        End Sub

        Public Shared Function Create() As RunspaceConfiguration
            Return New RunspaceConfiguration()
        End Function

        ''' <summary>
        ''' The real method returns the added PSSnapInInfo and may set warning; this one returns
        ''' nothing and always sets warning to Nothing.
        ''' </summary>
        Public Sub AddPSSnapIn(name As String, ByRef warning As PSSnapInException)
            warning = Nothing
            ExchangeShell.CheckSnapIn(name)
            If Not SnapIns.Contains(name, StringComparer.OrdinalIgnoreCase) Then SnapIns.Add(name)
        End Sub
    End Class

    Public NotInheritable Class RunspaceFactory
        Private Sub New()
        End Sub

        Public Shared Function CreateRunspace(configuration As RunspaceConfiguration) As Runspace
            Return New Runspace(configuration)
        End Function
    End Class

    Public Class Runspace
        Implements IDisposable

        Friend ReadOnly Configuration As RunspaceConfiguration
        Friend IsOpen As Boolean

        Friend Sub New(configuration As RunspaceConfiguration)
            Me.Configuration = configuration
        End Sub

        Public Sub Open()
            IsOpen = True
        End Sub

        Public Sub Close()
            IsOpen = False
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

        Public Function CreatePipeline() As Pipeline
            Return New Pipeline(Me)
        End Function

        Public Function CreatePipeline(command As String) As Pipeline
            Dim p = New Pipeline(Me)
            p.Commands.AddScript(command)
            Return p
        End Function
    End Class

    Public Class Pipeline
        Implements IDisposable

        Private ReadOnly _runspace As Runspace

        Friend Sub New(runspace As Runspace)
            _runspace = runspace
        End Sub

        Public ReadOnly Property Commands As New CommandCollection

        ''' <summary>
        ''' A real Pipeline can be invoked only once and throws on a second Invoke; this one runs
        ''' its command again on each call.
        ''' </summary>
        Public Function Invoke() As Collection(Of PSObject)
            If Not _runspace.IsOpen Then Throw New InvalidOperationException("The runspace is not open.")
            ' Chained commands (a | b) are not needed by the callers, so a pipeline holds exactly one.
            If Commands.Count <> 1 Then Throw New RuntimeException($"This shell runs one command per pipeline, not {Commands.Count}.")
            Dim output As New Collection(Of PSObject)
            Dim snapIns = _runspace.Configuration.SnapIns
            If Commands(0).IsScript Then
                ' Statements are split on semicolons and line breaks before quotes are read, so a
                ' quoted value holding ';' is cut in two, where PowerShell keeps it whole.
                For Each statement In Regex.Split(Commands(0).CommandText, "[;\r\n]+").Where(Function(s) s.Trim() <> "")
                    Dim args As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                    Dim tokens = Regex.Matches(statement, """[^""]*""|'[^']*'|\S+").Cast(Of Match).Select(Function(m) m.Value).ToList()
                    Dim i = 1
                    While i < tokens.Count
                        Dim t = tokens(i)
                        If t = "|" Then Throw New RuntimeException("Pipes are not supported by this shell.")
                        If Not t.StartsWith("-") Then Throw New RuntimeException($"A positional parameter cannot be found that accepts argument '{t}'.")
                        Dim name = t.Substring(1).Split(":"c)(0)
                        Dim value As String = If(t.Contains(":"), t.Substring(t.IndexOf(":"c) + 1), Nothing)
                        If value Is Nothing AndAlso i + 1 < tokens.Count AndAlso Not tokens(i + 1).StartsWith("-") Then
                            i += 1
                            value = tokens(i)
                        End If
                        Dim v As Object = If(value Is Nothing, True, value.Trim(""""c, "'"c))
                        ' Values stay strings, and the only variables that resolve are $true and
                        ' $false; $null or any other variable throws here, where PowerShell would
                        ' evaluate it.
                        If value IsNot Nothing AndAlso value.StartsWith("$") AndAlso Not Boolean.TryParse(value.Substring(1), v) Then
                            Throw New RuntimeException($"The variable '{value}' is not known to this shell.")
                        End If
                        AddArg(args, name, v)
                        i += 1
                    End While
                    For Each o In ExchangeShell.Run(tokens(0), args, snapIns)
                        output.Add(o)
                    Next
                Next
            Else
                Dim args As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                For Each p In Commands(0).Parameters
                    AddArg(args, p.Name.TrimStart("-"c).TrimEnd(":"c), If(p.Value, True))
                Next
                For Each o In ExchangeShell.Run(Commands(0).CommandText, args, snapIns)
                    output.Add(o)
                Next
            End If
            Return output
        End Function

        Private Shared Sub AddArg(args As Dictionary(Of String, Object), name As String, value As Object)
            If args.ContainsKey(name) Then Throw New RuntimeException($"Cannot bind parameter because parameter '{name}' is specified more than once.")
            args(name) = value
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class CommandCollection
        Inherits Collection(Of Command)

        Public Sub AddScript(scriptContents As String)
            Add(New Command(scriptContents, True))
        End Sub
    End Class

    Public Class Command
        Public Sub New(command As String)
            Me.New(command, False)
        End Sub

        Public Sub New(command As String, isScript As Boolean)
            CommandText = command
            Me.IsScript = isScript
        End Sub

        Public ReadOnly Property CommandText As String
        Public ReadOnly Property IsScript As Boolean
        Public ReadOnly Property Parameters As New CommandParameterCollection
    End Class

    Public Class CommandParameterCollection
        Inherits Collection(Of CommandParameter)

        Public Overloads Sub Add(name As String)
            Add(New CommandParameter(name, Nothing))
        End Sub

        Public Overloads Sub Add(name As String, value As Object)
            Add(New CommandParameter(name, value))
        End Sub
    End Class

    Public Class CommandParameter
        Public Sub New(name As String, value As Object)
            Me.Name = name
            Me.Value = value
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property Value As Object
    End Class

End Namespace
