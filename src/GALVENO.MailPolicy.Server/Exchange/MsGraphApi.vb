' Gets app-only Microsoft Graph access tokens through the MSAL client-credentials flow, using the
' tenant, client id and secret from Settings. MsGraphAuthProvider then attaches such a token as a
' bearer header to Graph SDK requests.
Imports System.Net.Http.Headers
Imports System.Net.Http
Imports System.Threading
Imports Microsoft.Identity.Client
Imports Microsoft.Graph
Imports System.Globalization

Namespace Exchange
Public Class MsGraphApi

    Public Class MsGraphAuthProvider
        Implements IAuthenticationProvider

        ''' <summary>
        ''' The token is fixed at construction and never refreshed, so a new provider is needed once
        ''' it expires.
        ''' </summary>
        Private _token As String

        Public Sub New(token As String)
            _token = token
        End Sub

        Public Function AuthenticateRequestAsync(request As HttpRequestMessage) As Task Implements IAuthenticationProvider.AuthenticateRequestAsync
            request.Headers.Authorization = New AuthenticationHeaderValue("Bearer", _token)
            Return Task.CompletedTask
        End Function
    End Class

    Public Class AuthenticationConfig
        Public Property Instance() As String

        Public Property Tenant() As String

        Public Property ClientId() As String

        Public ReadOnly Property Authority() As String
            Get
                Return String.Format(CultureInfo.InvariantCulture, Instance, Tenant)
            End Get
        End Property

        Public Property ClientSecret() As String

        Public Property CertificateName() As String

        Public Sub New()
            Instance = "https://login.microsoftonline.com/{0}"
        End Sub
    End Class


    Public Shared Async Function GetAccessToken(cancellationToken As CancellationToken) As Task(Of AuthenticationResult)

        Dim config As New AuthenticationConfig
        config.Instance = "https://login.microsoftonline.com/{0}"
        config.Tenant = Settings.Instance.CloudTenantId
        config.ClientId = Settings.Instance.CloudClientId
        config.ClientSecret = Settings.Instance.CloudClientSecret

        ' True asks MSAL to validate the authority. The app, and with it MSAL's default in-memory
        ' token cache, is built anew on each call.
        Dim app = ConfidentialClientApplicationBuilder.Create(config.ClientId).WithClientSecret(config.ClientSecret).WithAuthority(New Uri(config.Authority), True).Build()

        ' The ".default" scope requests the application permissions already granted to the app, as
        ' the client-credentials flow requires.
        Dim scopes = {"https://graph.microsoft.com/.default"}
        Dim result As AuthenticationResult = Nothing

        result = Await app.AcquireTokenForClient(scopes).ExecuteAsync(cancellationToken)
        Return result

    End Function

End Class
End Namespace
