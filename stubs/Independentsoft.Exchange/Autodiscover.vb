' Stand-in for the Independentsoft Autodiscover client: answers with the EWS URL for an address whose mailbox is in the local store.
Imports System.Net
Imports LocalMailboxStore

Namespace Independentsoft.Exchange.Autodiscover

    Public Class AutodiscoverException
        Inherits Exception
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class User
        Public Property DisplayName As String
        Public Property AutoDiscoverSMTPAddress As String
    End Class

    Public Class OutlookWebAccessUrl
        Public Property Url As String
        Public Property AuthenticationMethods As IList(Of String)
    End Class

    Public Class WebAccess
        Public Property OutlookWebAccessUrls As New List(Of OutlookWebAccessUrl)
    End Class

    Public Class WebProtocol
        Public Property InternalAccess As WebAccess
        Public Property ExternalAccess As WebAccess
    End Class

    Public Class ExchangeProtocol
        Public Property Server As String
        Public Property ServerDN As String
        Public Property ActiveDirectory As String
        Public Property ExchangeWebServiceUrl As String
    End Class

    Public Class Account
        Public Property Action As String
        Public Property RedirectEmailAddress As String
        Public Property RedirectUrl As String
        Public Property ExchangeProtocol As ExchangeProtocol
        Public Property WebProtocol As WebProtocol
    End Class

    Public Class OutlookProvider
        Public Property User As User
        Public Property Account As Account
    End Class

    Public Class AutodiscoverService
        Private ReadOnly _url As Uri, _credential As NetworkCredential

        Public Sub New(url As String, credential As NetworkCredential)
            _url = New Uri(url)
            _credential = credential
        End Sub

        ''' <summary>"settings" with the EWS URL on the autodiscover host, "redirectAddr" for a store.xml mailbox entry with a redirect.</summary>
        Public Function AutodiscoverOutlookProvider(emailAddress As String) As OutlookProvider
            ' No HTTP request is sent: only the URL path is checked and the answer comes from the
            ' local store, while the library's client posts the autodiscover request to the server
            ' and parses its XML reply.
            If Not _url.AbsolutePath.Equals("/autodiscover/autodiscover.xml", StringComparison.OrdinalIgnoreCase) Then
                Throw New WebException("The remote server returned an error: (404) Not Found.", WebExceptionStatus.ProtocolError)
            End If
            Dim store = MailStore.Open()
            If store.Authenticate(_credential) Is Nothing Then Throw New WebException("The remote server returned an error: (401) Unauthorized.", WebExceptionStatus.ProtocolError)
            Dim redirect = CStr(store.MailboxEntry(emailAddress)?.Attribute("redirect"))
            If Not String.IsNullOrEmpty(redirect) Then
                Return New OutlookProvider With {.Account = New Account With {.Action = "redirectAddr", .RedirectEmailAddress = redirect}}
            End If
            If store.MailboxDir(emailAddress) Is Nothing Then Throw New AutodiscoverException("The email address can't be found.")
            ' The EWS and OWA URLs are built from the given host, not read from a server reply.
            Dim baseUrl = _url.Scheme & "://" & _url.Authority
            Return New OutlookProvider With {
                .User = New User With {.DisplayName = store.DisplayName(emailAddress), .AutoDiscoverSMTPAddress = emailAddress},
                .Account = New Account With {.Action = "settings",
                    .ExchangeProtocol = New ExchangeProtocol With {.Server = _url.Host, .ExchangeWebServiceUrl = baseUrl & "/EWS/Exchange.asmx"},
                    .WebProtocol = New WebProtocol With {.InternalAccess = New WebAccess With {.OutlookWebAccessUrls = New List(Of OutlookWebAccessUrl) From {
                        New OutlookWebAccessUrl With {.Url = baseUrl & "/owa/", .AuthenticationMethods = {"Basic"}}}}}}}
        End Function
    End Class
End Namespace
