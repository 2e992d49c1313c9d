' Holds the archiving settings in ArchiveMessageActionParams and provides shared helpers for
' preparing file-system paths and text. The helpers create a missing directory, filter characters,
' strip accents and format a byte count. The action counts as empty until Params is assigned.
Imports System.Runtime.Serialization
Imports System.Text
Imports GALVENO.MailPolicy.Core.Logging

<Serializable()> <DataContract()>
Public Class ArchiveMessageAction
    Inherits Action

    Private Shared Log As ILogger = LogManager.GetLogger("ArchiveMessageAction")
    Public Sub New()

    End Sub

    Private _params As ArchiveMessageActionParams
    <DataMember()>
    Public Property Params() As ArchiveMessageActionParams
        Get
            Return _params
        End Get
        Set(ByVal value As ArchiveMessageActionParams)
            _params = value
        End Set
    End Property


    ''' <summary>
    ''' The creation is noted in the context's message report; if it fails, an error is reported and
    ''' the exception rethrown so the caller sees the failure.
    ''' </summary>
    Public Shared Sub EnsureDirectoryExist(ByVal path As String, ByVal context As IRuleContext)
        If Not IO.Directory.Exists(path) Then
            context.MessageReport.Info("Directory {0} is not exist, creating", path)
            Try
                IO.Directory.CreateDirectory(path)
            Catch ex As Exception
                context.MessageReport.Error("Failed to create directory {0}", path)
                Throw
            End Try
        End If
    End Sub

    Public Overrides Function PerformAction(ByVal context As IRuleContext) As ActionResult

    End Function

    Public Shared Function ReplaceUnsupportedSymbols(ByVal input As String) As String
        ' Letters and digits of any script pass, plus these punctuation marks, which include path
        ' separators and the drive colon. Everything else, spaces included, is dropped, so "a
        ' b*c.txt" becomes "abc.txt".
        Dim allowedSymbols As List(Of Char) = New Char() {":", "/", "\", ".", ",", ";", "'", "#", "@", "!", "%", "^", "&", "+", "_", "-", "$", "(", ")", "[", "]"}.ToList()
        Dim result As System.Text.StringBuilder = New System.Text.StringBuilder()
        For Each c As Char In input
            If Char.IsLetterOrDigit(c) OrElse allowedSymbols.Contains(c) Then
                result.Append(c)
            Else
                result.Append("")
            End If
        Next

        Return result.ToString
    End Function

    Public Shared Function RemoveAccents(ByVal input As String) As String
        ' FormKD splits a character into its base and combining marks and expands compatibility
        ' forms, so dropping NonSpacingMark characters turns "é" into "e".
        Dim normalized As Object = input.Normalize(Text.NormalizationForm.FormKD)
        Dim sb As System.Text.StringBuilder = New System.Text.StringBuilder()

        For Each c As Char In normalized
            If Char.GetUnicodeCategory(c) <> Globalization.UnicodeCategory.NonSpacingMark Then sb.Append(c)
        Next
        Return sb.ToString()
    End Function

    Public Shared Function GetSizeString(ByVal size As Integer) As String
        ' Uses decimal units of 1000 with strict comparisons: 1000 gives "1000 bytes", 1500 gives
        ' "1.5 Kb" and 2500000 gives "2.5 Mb", with the decimal separator taken from the current
        ' culture.
        If size > 1000 * 1000 Then
            Return String.Format("{0} Mb", Math.Round(size / (1000 * 1000), 2))
        ElseIf size > 1000 Then
            Return String.Format("{0} Kb", Math.Round(size / 1000, 2))
        Else
            Return String.Format("{0} bytes", size)
        End If
    End Function

    Public Overrides ReadOnly Property IsEmpty As Boolean
        Get
            Return Params Is Nothing
        End Get
    End Property

    Protected Overrides Function GetDescription() As String
        Return My.Resources.Resources.Action_ArchiveMessage_Description
    End Function
End Class

<Serializable()> <DataContract()>
Public Class ArchiveMessageActionParams
    ''' <summary>
    ''' Defaults to an empty string rather than Nothing.
    ''' </summary>
    Private _pathToSave As String = String.Empty
    <DataMember()>
    Public Property PathToSave() As String
        Get
            Return _pathToSave
        End Get
        Set(ByVal value As String)
            _pathToSave = value
        End Set
    End Property
End Class
