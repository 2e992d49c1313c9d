' Stand-in for ServiceStack v3 ServiceInterface.Auth: sessions, the auth feature and credentials login against an IUserAuthRepository.
Imports System.Net
Imports ServiceStack.Common.ServiceClient.Web
Imports ServiceStack.ServiceInterface.ServiceModel
Imports ServiceStack.WebHost.Endpoints

Namespace ServiceStack.ServiceInterface.Auth
    Public Interface IAuthSession
        Property Id As String
        Property UserAuthId As String
        Property UserAuthName As String
        Property DisplayName As String
        Property IsAuthenticated As Boolean
    End Interface

    Public Class AuthUserSession
        Implements IAuthSession
        Public Property Id As String Implements IAuthSession.Id
        Public Property UserAuthId As String Implements IAuthSession.UserAuthId
        Public Property UserAuthName As String Implements IAuthSession.UserAuthName
        Public Property DisplayName As String Implements IAuthSession.DisplayName
        Public Property IsAuthenticated As Boolean Implements IAuthSession.IsAuthenticated
    End Class

    Public Class UserAuth
        Public Property Id As Integer
        Public Property UserName As String
        Public Property Email As String
        Public Property DisplayName As String
        Public Property PasswordHash As String
    End Class

    Public Interface IUserAuthRepository
        Function GetUserAuthByUserName(userNameOrEmail As String) As UserAuth
        Function TryAuthenticate(userName As String, password As String, ByRef userAuth As UserAuth) As Boolean
    End Interface

    Public Interface IAuthProvider
        ReadOnly Property Provider As String
        Function Authenticate(authService As Service, session As IAuthSession, request As Common.ServiceClient.Web.Auth) As Object
    End Interface

    Public Class CredentialsAuthProvider
        Implements IAuthProvider

        Public Overridable ReadOnly Property Provider As String = "credentials" Implements IAuthProvider.Provider

        Public Overridable Function Authenticate(authService As Service, session As IAuthSession, request As Common.ServiceClient.Web.Auth) As Object Implements IAuthProvider.Authenticate
            If String.IsNullOrEmpty(request.UserName) OrElse String.IsNullOrEmpty(request.Password) Then
                Throw New ArgumentException("UserName and Password are required")
            End If
            Dim repository = authService.TryResolve(Of IUserAuthRepository)()
            If repository Is Nothing Then Throw New InvalidOperationException("No IUserAuthRepository is registered")
            Dim userAuth As UserAuth = Nothing
            If Not repository.TryAuthenticate(request.UserName, request.Password, userAuth) Then
                Throw New HttpError(HttpStatusCode.Unauthorized, "Unauthorized", "Invalid UserName or Password")
            End If
            session.IsAuthenticated = True
            session.UserAuthName = If(userAuth?.UserName, request.UserName)
            session.UserAuthId = userAuth?.Id.ToString()
            session.DisplayName = userAuth?.DisplayName
            authService.SaveSession(session)
            Return New AuthResponse With {.SessionId = session.Id, .UserName = session.UserAuthName, .ResponseStatus = New ResponseStatus()}
        End Function
    End Class

    ''' <summary>Adds the /auth and /auth/{provider} routes, served by the given providers.</summary>
    Public Class AuthFeature
        Implements IPlugin

        Public Sub New(sessionFactory As Func(Of IAuthSession), authProviders As IAuthProvider(), Optional htmlRedirect As String = "~/login")
            Me.SessionFactory = sessionFactory
            Me.AuthProviders = authProviders
            Me.HtmlRedirect = htmlRedirect
        End Sub

        Public ReadOnly Property SessionFactory As Func(Of IAuthSession)
        Public ReadOnly Property AuthProviders As IAuthProvider()
        Public Property HtmlRedirect As String

        ''' <summary>
        ''' Only the auth service is registered here, while ServiceStack's AuthFeature by default
        ''' also registers the services that assign and remove roles.
        ''' </summary>
        Public Sub Register(appHost As AppHostHttpListenerLongRunningBase) Implements IPlugin.Register
            appHost.RegisterService(GetType(AuthService))
        End Sub
    End Class

    Friend Class AuthService
        Inherits Service

        Public Function Any(request As Common.ServiceClient.Web.Auth) As Object
            Dim providers = Host.Plugins.OfType(Of AuthFeature)().First().AuthProviders
            ' A provider named logout gets no special handling here, whereas ServiceStack treats
            ' /auth/logout as a request to end the current session.
            Dim provider = If(String.IsNullOrEmpty(request.provider), providers.FirstOrDefault(),
                              providers.FirstOrDefault(Function(p) String.Equals(p.Provider, request.provider, StringComparison.OrdinalIgnoreCase)))
            If provider Is Nothing Then Throw New HttpError(HttpStatusCode.NotFound, "NotFound", "No auth provider '" & request.provider & "'")
            Return provider.Authenticate(Me, GetSession(), request)
        End Function
    End Class
End Namespace
