' Adds a configured list of files to the message as attachments when the rule runs in a writable
' context. Each AttachmentInfo pairs a source file name with the name shown in the message.
' PerformAction walks the list in order, IsEmpty tells whether there is anything to add, and
' GetDescription renders the same list as text. Both the list and its items are data contracts, so
' the configuration round-trips through serialization.
Imports System.Runtime.Serialization
Imports GALVENO.MailPolicy.Core.Logging

<Serializable()> <DataContract()>
Public Class AddAttachmentsAction
    Inherits Action

    Private Shared ReadOnly Log As ILogger = LogManager.GetLogger("AddAttachmentsAction")
    Public Sub New()
        ' Starts with an empty list, so a newly created action reports IsEmpty as True until
        ' entries are added.
        Attachments = New List(Of AttachmentInfo)()
    End Sub

    Private _Attachments As List(Of AttachmentInfo)

    <DataMember()>
    Public Property Attachments() As List(Of AttachmentInfo)
        Get
            Return _Attachments
        End Get
        Set(value As List(Of AttachmentInfo))
            _Attachments = value
        End Set
    End Property

    Public Overrides ReadOnly Property IsContentRelated As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property IsRecipientRelated() As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overrides Function PerformAction(ByVal context As IRuleContext) As ActionResult
        ' In a read-only context the message must not be altered, so nothing is added or reported.
        If context.ReadOnly Then Return ActionResult.Nothing
        Dim changed As Boolean = False
        For Each att In Attachments
            Try
                Dim a As Attachment = Attachment.Create(att.Filename, False)
                a.DisplayName = att.Displayname
                context.Message.Attachments.Add(a)
                changed = True
                context.MessageReport.Info(My.Resources.Resources.AddingAttachmentToMessage, att.Filename, att.Displayname)
            Catch ex As Exception
                context.MessageReport.Error(ex, My.Resources.Resources.Error_FailedToAddAttachment,
                                            String.Format("""{0}""({1})", att.Displayname, att.Filename))
                Log.Error(ex, String.Format(My.Resources.Resources.Error_FailedToAddAttachment, String.Format("""{0}""({1})", att.Displayname, att.Filename)))
                ' The failure goes to both the message report and the log, then is rethrown, so
                ' the loop stops at the first bad entry and attachments added before it stay on
                ' the message.
                Throw
            End Try
        Next
        ' IIf returns Object, which is converted back to ActionResult; reaching here with changed
        ' set means the list was non-empty and every entry was added.
        Return IIf(changed, ActionResult.MessageChanged, ActionResult.Nothing)
    End Function

    Public Overrides ReadOnly Property IsEmpty As Boolean
        Get
            Return Attachments.Count = 0
        End Get
    End Property

    Protected Overrides Function GetDescription() As String
        Dim atFiles As New List(Of String)
        For Each att In Attachments
            ' Each entry shows the display name in quotes and then the file name in parentheses,
            ' so Report and C:\r.pdf give "Report"(C:\r.pdf), and entries are joined with a comma
            ' and a space.
            atFiles.Add(String.Format("""{0}""({1})", att.Displayname, att.Filename))
        Next
        Return String.Format(My.Resources.Resources.Action_AddAttachments_Description, String.Join(", ", atFiles.ToArray()))
    End Function

    <Serializable()> <DataContract()>
    Public Class AttachmentInfo
        Private _Filename As String
        <DataMember()>
        Public Property Filename() As String
            Get
                Return _Filename
            End Get
            Set(value As String)
                _Filename = value
            End Set
        End Property

        Private _Displayname As String
        <DataMember()>
        Public Property Displayname() As String
            Get
                Return _Displayname
            End Get
            Set(value As String)
                _Displayname = value
            End Set
        End Property

        Public Sub New()
            Filename = String.Empty
            Displayname = String.Empty
        End Sub
    End Class
End Class
