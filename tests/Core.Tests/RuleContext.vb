' Test context: the rule and post-action context the server's RuleProcessor hands to Core's conditions and actions.
Imports System.IO
Imports GALVENO.MailPolicy.Core.ActiveDirectory
Imports GALVENO.MailPolicy.Core.Filters

''' <summary>
''' One object serves as both rule context and post-action context; properties that implement
''' members of both interfaces let what a rule step sets be seen by a post action.
''' </summary>
Public Class RuleContext
    Implements IRuleContext, IPostActionContext

    Public ReadOnly Settings As New SettingsService()
    ''' <summary>
    ''' Post actions are recorded with their arguments rather than run, so a test can inspect or run
    ''' them; Submitted records each message handed to SubmitMessage.
    ''' </summary>
    Public ReadOnly PostActions As New List(Of Tuple(Of PostActionDelegate, Object()))
    Public ReadOnly Submitted As New List(Of Tuple(Of IMessage, IAddressItem, IEnumerable(Of IAddressItem)))

    Public Sub New()
        ' Property initializers run before this body, so ProcessProperties already exists and is
        ' seeded here with an empty MailFlowItems list.
        ProcessProperties.SetProperty("MailFlowItems", New List(Of MailFlowItem))
    End Sub

    Public Function GetService(serviceType As Type) As Object Implements IServiceProvider.GetService
        ' Only the ISettingsProvider type is served, with the SettingsService; any other type
        ' gives Nothing.
        Return If(serviceType Is GetType(ISettingsProvider), Settings, Nothing)
    End Function

    Public Sub AddPostAction(actionID As String, actionDelegate As PostActionDelegate, args() As Object, isContentRelated As Boolean, isRecipientRelated As Boolean, description As String) Implements IRuleContext.AddPostAction
        ' Only the delegate and arguments are kept; the ID, both flags and the description are
        ' dropped.
        PostActions.Add(Tuple.Create(actionDelegate, args))
    End Sub

    Public Sub SubmitMessage(message As IMessage, sender As IAddressItem, recipients As IEnumerable(Of IAddressItem)) Implements IPostActionContext.SubmitMessage
        Submitted.Add(Tuple.Create(message, sender, recipients))
    End Sub

    Public Property Message As IMessage = New SimpleMessage() Implements IRuleContext.Message
    Public Property OriginalMessage As IMessage = New SimpleMessage() Implements IRuleContext.OriginalMessage, IPostActionContext.OriginalMessage
    Public Property MacroStringBuilder As New MacroStringBuilder() Implements IRuleContext.MacroStringBuilder, IPostActionContext.MacroStringBuilder
    Public Property MessageReport As New MessageReport() Implements IRuleContext.MessageReport, IPostActionContext.MessageReport
    Public Property ProcessProperties As New PropertyContainer() Implements IRuleContext.ProcessProperties, IPostActionContext.ProcessProperties
    Public Property RuleProperties As New PropertyContainer() Implements IRuleContext.RuleProperties
    Public Property DynamicActions As New List(Of Action) Implements IRuleContext.DynamicActions
    ''' <summary>
    ''' AppPath is the system temp folder and ProcessID is test; the properties below with no
    ''' initializer start as Nothing, False or 0.
    ''' </summary>
    Public Property AppPath As String = Path.GetTempPath() Implements IRuleContext.AppPath
    Public Property ProcessID As String = "test" Implements IRuleContext.ProcessID, IPostActionContext.ProcessID
    Public Property Sender As IAddressItem Implements IRuleContext.Sender
    Public Property CurrentRecipient As MessageRecipient Implements IRuleContext.CurrentRecipient, IPostActionContext.CurrentRecipient
    Public Property Block As Boolean Implements IRuleContext.Block
    Public Property [ReadOnly] As Boolean Implements IRuleContext.ReadOnly
    Public Property [Stop] As Boolean Implements IRuleContext.Stop
    Public Property Recipients As IEnumerable(Of MessageRecipient) Implements IRuleContext.Recipients
    Public Property CurrentRecipientAdObject As ADObject Implements IRuleContext.CurrentRecipientAdObject
    Public Property SenderAdObject As ADObject Implements IRuleContext.SenderAdObject
    Public Property DelegateSender As IAddressItem Implements IRuleContext.DelegateSender
    Public Property MessageVersion As String Implements IRuleContext.MessageVersion
    Public Property ProcessTempPath As String Implements IRuleContext.ProcessTempPath
    Public Property UpdateMessageInfo As UpdateMessageInfo Implements IRuleContext.UpdateMessageInfo
    Public Property UpdateContainer As IZip Implements IRuleContext.UpdateContainer
    Public Property Timer As Stopwatcher Implements IRuleContext.Timer
    Public Property CISignSettings As clsCISignSettings Implements IRuleContext.CISignSettings
    ''' <summary>
    ''' SettingsProvider is separate from Settings and stays Nothing unless a test sets it.
    ''' </summary>
    Public Property SettingsProvider As ISettingsProvider Implements IPostActionContext.SettingsProvider
    Public Property ADProvider As ADController Implements IPostActionContext.ADProvider
    Public Property MessagesSentCount As Integer Implements IPostActionContext.MessagesSentCount
End Class

''' <summary>
''' The filter conditions call these two lookups late bound on the ISettingsProvider service.
''' </summary>
Public Class SettingsService
    Public UserFilter As UserFilter
    Public WordFilter As WordFilter

    Public Function GetUserFilter(id As String) As UserFilter
        ' Returns the set filter only when its Id equals id, otherwise Nothing, also when no
        ' filter is set.
        Return If(UserFilter IsNot Nothing AndAlso UserFilter.Id = id, UserFilter, Nothing)
    End Function

    Public Function GetWordFilters() As IEnumerable(Of WordFilter)
        ' Always one element, the WordFilter field, which is Nothing when none was set.
        Return {WordFilter}
    End Function
End Class

''' <summary>
''' SimpleMessage with the read-receipt and signature flags that a MIME message carries.
''' </summary>
<Serializable>
Public Class FlagMessage
    Inherits SimpleMessage
    Implements IMessage

    ''' <summary>
    ''' Both start as False, so a test sets them to make a message request a read receipt or count
    ''' as signed.
    ''' </summary>
    Public Property Receipt As Boolean Implements IMessage.ReadReceiptRequested
    Public Property Signed As Boolean Implements IMessage.DigitalSignature
End Class
