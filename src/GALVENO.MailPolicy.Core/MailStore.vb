' Holds one shared MailStore in a private field and hands it out through the read-only Current
' property.
Imports System.Net.Mail
Imports System.Data.SqlClient
Imports System.Web

Partial Public MustInherit Class MailStore
    Private Shared _instance As MailStore

#Region "Properties"

    ''' <summary>
    ''' Returns whatever _instance holds, which is Nothing until it is assigned.
    ''' </summary>
    Public Shared ReadOnly Property Current As MailStore
        Get
            Return _instance
        End Get
    End Property

#End Region

End Class
