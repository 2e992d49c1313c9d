' Stand-in for the Microsoft sign-in library (MSAL): client-credential tokens are issued locally, without contacting a sign-in service.
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading

Namespace Microsoft.Identity.Client

    Public Class AuthenticationResult
        Public Property AccessToken As String
        Public Property ExpiresOn As DateTimeOffset
    End Class

    Public Class ConfidentialClientApplicationBuilder
        Private ReadOnly _clientId As String
        Private _secret As String, _authority As Uri

        Private Sub New(clientId As String)
            _clientId = clientId
        End Sub

        Public Shared Function Create(clientId As String) As ConfidentialClientApplicationBuilder
            If String.IsNullOrWhiteSpace(clientId) Then Throw New ArgumentNullException(NameOf(clientId))
            Return New ConfidentialClientApplicationBuilder(clientId)
        End Function

        Public Function WithClientSecret(clientSecret As String) As ConfidentialClientApplicationBuilder
            _secret = clientSecret
            Return Me
        End Function

        Public Function WithAuthority(authorityUri As Uri, validateAuthority As Boolean) As ConfidentialClientApplicationBuilder
            If validateAuthority AndAlso authorityUri.Segments.Length < 2 Then Throw New ArgumentException("The authority has no tenant: " & authorityUri.ToString())
            _authority = authorityUri
            Return Me
        End Function

        Public Function Build() As ConfidentialClientApplication
            If String.IsNullOrEmpty(_secret) Then Throw New InvalidOperationException("A confidential client application needs a client secret.")
            Return New ConfidentialClientApplication(_clientId, _secret, If(_authority, New Uri("https://login.microsoftonline.com/common/")))
        End Function
    End Class

    Public Class ConfidentialClientApplication
        Friend ReadOnly ClientId, Secret As String, Authority As Uri

        Friend Sub New(clientId As String, secret As String, authority As Uri)
            Me.ClientId = clientId : Me.Secret = secret : Me.Authority = authority
        End Sub

        Public Function AcquireTokenForClient(scopes As IEnumerable(Of String)) As AcquireTokenForClientParameterBuilder
            Return New AcquireTokenForClientParameterBuilder(Me, scopes.ToList())
        End Function
    End Class

    Public Class AcquireTokenForClientParameterBuilder
        Private ReadOnly _app As ConfidentialClientApplication, _scopes As List(Of String)

        Friend Sub New(app As ConfidentialClientApplication, scopes As List(Of String))
            _app = app : _scopes = scopes
        End Sub

        ''' <summary>
        ''' A JWT for the scope's resource with tid (authority tenant), appid and exp, signed HS256 with the client
        ''' secret, so that a resource knowing the secret can check it.
        ''' </summary>
        Public Function ExecuteAsync(cancellationToken As CancellationToken) As Task(Of AuthenticationResult)
            ' The token is made locally on every call, with no token cache, and is signed with the
            ' client secret. MSAL instead gets its tokens from the sign-in service, which signs
            ' them with its own keys, and it answers repeated calls from its cache.
            cancellationToken.ThrowIfCancellationRequested()
            If _scopes.Count <> 1 OrElse Not _scopes(0).EndsWith("/.default") Then
                Throw New InvalidOperationException("AADSTS1002012: The provided value for scope is not valid. Client credential flows must have a scope value with /.default.")
            End If
            Dim now = DateTimeOffset.UtcNow, expires = now.AddHours(1)
            Dim tenant = _app.Authority.Segments(1).Trim("/"c)
            Dim payload = String.Format("{{""aud"":""{0}"",""iss"":""{1}"",""tid"":""{2}"",""appid"":""{3}"",""iat"":{4},""exp"":{5}}}",
                Esc(_scopes(0).Substring(0, _scopes(0).Length - "/.default".Length)), Esc(_app.Authority.ToString()), Esc(tenant), Esc(_app.ClientId),
                now.ToUnixTimeSeconds(), expires.ToUnixTimeSeconds())
            Dim unsigned = B64("{""alg"":""HS256"",""typ"":""JWT""}") & "." & B64(payload)
            Using h As New HMACSHA256(Encoding.UTF8.GetBytes(_app.Secret))
                Dim sig = B64(h.ComputeHash(Encoding.ASCII.GetBytes(unsigned)))
                Return Task.FromResult(New AuthenticationResult With {.AccessToken = unsigned & "." & sig, .ExpiresOn = expires})
            End Using
        End Function

        Private Shared Function Esc(s As String) As String
            Return s.Replace("\", "\\").Replace("""", "\""")
        End Function

        Private Shared Function B64(s As String) As String
            Return B64(Encoding.UTF8.GetBytes(s))
        End Function

        Private Shared Function B64(b As Byte()) As String
            Return Convert.ToBase64String(b).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
        End Function
    End Class
End Namespace
