' Defines a login step that takes a user name and password and returns an IMailPolicyServer
' handle.
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography
Imports GALVENO.MailPolicy.Core.Logging

Public Interface IMailPolicyServerLogin
	Function Login(ByVal user As String, ByVal password As String) As IMailPolicyServer
End Interface
