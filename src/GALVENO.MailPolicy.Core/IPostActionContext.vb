' Gives a post action the macro builder, current recipient, original message, settings, AD
' controller, process properties and ID, a sent-message count and the message report.
' SubmitMessage sends a new message from a chosen sender to chosen recipients.
Imports GALVENO.MailPolicy.Core.ActiveDirectory

''' <summary>
''' Context for making post actions
''' </summary>
Public Interface IPostActionContext
	ReadOnly Property MacroStringBuilder As MacroStringBuilder
	ReadOnly Property CurrentRecipient As MessageRecipient
	ReadOnly Property OriginalMessage As IMessage
	ReadOnly Property SettingsProvider As ISettingsProvider
	ReadOnly Property ADProvider As ActiveDirectory.ADController
	ReadOnly Property ProcessProperties As PropertyContainer
	ReadOnly Property ProcessID As String
	ReadOnly Property MessagesSentCount As Integer
	ReadOnly Property MessageReport As MessageReport

	''' <summary>
	''' Provide ability to submit new message
	''' </summary>
	Sub SubmitMessage(ByVal message As IMessage, ByVal sender As IAddressItem, ByVal recipients As IEnumerable(Of IAddressItem))
End Interface
