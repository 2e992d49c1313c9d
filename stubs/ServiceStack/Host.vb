' Stand-in for ServiceStack v3 hosting: Funq container, cache, logging, Service base and an HttpListener app host that routes XML requests to services.
Imports System.Collections.Concurrent
Imports System.Net
Imports System.Reflection
Imports System.Runtime.Serialization
Imports System.Security.Cryptography
Imports System.Threading
Imports ServiceStack.CacheAccess
Imports ServiceStack.CacheAccess.Providers
Imports ServiceStack.Configuration
Imports ServiceStack.Logging
Imports ServiceStack.ServiceHost
Imports ServiceStack.ServiceInterface
Imports ServiceStack.ServiceInterface.Auth
Imports ServiceStack.ServiceInterface.ServiceModel

Namespace Funq
    Public Class Container
        Private ReadOnly _instances As New ConcurrentDictionary(Of Type, Object)()

        Public Property Adapter As IContainerAdapter

        Public Sub Register(Of T)(instance As T)
            _instances(GetType(T)) = instance
        End Sub

        Public Function TryResolve(Of T)() As T
            Dim value = Resolve(GetType(T), False)
            If value Is Nothing Then Return Nothing
            Return DirectCast(value, T)
        End Function

        Public Function Resolve(Of T)() As T
            Return DirectCast(Resolve(GetType(T), True), T)
        End Function

        ''' <summary>Own registrations first, then the adapter's TryResolve; when required, the adapter's Resolve reports what is missing.</summary>
        Friend Function Resolve(type As Type, required As Boolean) As Object
            Dim value As Object = Nothing
            If _instances.TryGetValue(type, value) Then Return value
            If Adapter IsNot Nothing Then
                value = GetType(IContainerAdapter).GetMethod("TryResolve").MakeGenericMethod(type).Invoke(Adapter, Nothing)
                If value Is Nothing AndAlso required Then
                    Try
                        value = GetType(IContainerAdapter).GetMethod("Resolve").MakeGenericMethod(type).Invoke(Adapter, Nothing)
                    Catch ex As TargetInvocationException
                        Throw ex.InnerException
                    End Try
                End If
            End If
            ' Types that cannot be resolved throw InvalidOperationException in this stub, whereas
            ' Funq throws its own ResolutionException.
            If value Is Nothing AndAlso required Then Throw New InvalidOperationException("Cannot resolve " & type.FullName)
            Return value
        End Function
    End Class
End Namespace

Namespace ServiceStack.Configuration
    Public Interface IContainerAdapter
        Function TryResolve(Of T)() As T
        Function Resolve(Of T)() As T
    End Interface
End Namespace

Namespace ServiceStack.CacheAccess
    Public Interface ICacheClient
        Function [Get](Of T)(key As String) As T
        ''' <summary>
        ''' This stub's cache interface has only this Set, with no expiry, so entries stay until
        ''' removed; the library's ICacheClient also has Set overloads that take an expiry, plus
        ''' Add, Replace and Increment.
        ''' </summary>
        Function [Set](Of T)(key As String, value As T) As Boolean
        Function Remove(key As String) As Boolean
    End Interface
End Namespace

Namespace ServiceStack.CacheAccess.Providers
    Public Class MemoryCacheClient
        Implements ICacheClient
        Private ReadOnly _items As New ConcurrentDictionary(Of String, Object)()

        Public Function [Get](Of T)(key As String) As T Implements ICacheClient.Get
            Dim value As Object = Nothing
            If _items.TryGetValue(key, value) AndAlso TypeOf value Is T Then Return DirectCast(value, T)
            Return Nothing
        End Function

        Public Function [Set](Of T)(key As String, value As T) As Boolean Implements ICacheClient.Set
            _items(key) = value
            Return True
        End Function

        Public Function Remove(key As String) As Boolean Implements ICacheClient.Remove
            Return _items.TryRemove(key, Nothing)
        End Function
    End Class
End Namespace

Namespace ServiceStack.Logging
    Public Interface ILog
        ReadOnly Property IsDebugEnabled As Boolean
        Sub Debug(message As Object)
        Sub Debug(message As Object, exception As Exception)
        Sub DebugFormat(format As String, ParamArray args() As Object)
        Sub [Error](message As Object)
        Sub [Error](message As Object, exception As Exception)
        Sub ErrorFormat(format As String, ParamArray args() As Object)
        Sub Fatal(message As Object)
        Sub Fatal(message As Object, exception As Exception)
        Sub FatalFormat(format As String, ParamArray args() As Object)
        Sub Info(message As Object)
        Sub Info(message As Object, exception As Exception)
        Sub InfoFormat(format As String, ParamArray args() As Object)
        Sub Warn(message As Object)
        Sub Warn(message As Object, exception As Exception)
        Sub WarnFormat(format As String, ParamArray args() As Object)
    End Interface

    Public Interface ILogFactory
        Function GetLogger(typeName As String) As ILog
        Function GetLogger(type As Type) As ILog
    End Interface

    Public Class LogManager
        ''' <summary>
        ''' This stays Nothing until a factory is assigned, and Log then writes nothing; the
        ''' library's LogManager falls back to a null log factory and offers GetLogger itself.
        ''' </summary>
        Public Shared Property LogFactory As ILogFactory
    End Class
End Namespace

Namespace ServiceStack.ServiceInterface
    ''' <summary>
    ''' This attribute is only a marker in this stub: Execute checks that the ss-id session exists
    ''' and IsAuthenticated. The library's attribute is a request filter that can also name an auth
    ''' provider.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Class Or AttributeTargets.Method, Inherited:=True)>
    Public Class AuthenticateAttribute
        Inherits Attribute
    End Class

    Public MustInherit Class Service
        Implements IService
        Friend Host As WebHost.Endpoints.AppHostHttpListenerLongRunningBase
        Friend Context As HttpListenerContext

        ''' <summary>
        ''' This exposes the raw HttpListenerRequest; the library's Service exposes its own
        ''' IHttpRequest and IHttpResponse abstractions.
        ''' </summary>
        Public ReadOnly Property Request As HttpListenerRequest
            Get
                Return Context?.Request
            End Get
        End Property

        Public ReadOnly Property Response As HttpListenerResponse
            Get
                Return Context?.Response
            End Get
        End Property

        Public Function TryResolve(Of T)() As T
            Return Host.Container.TryResolve(Of T)()
        End Function

        ''' <summary>The session of the request's ss-id cookie, or a new unauthenticated one.</summary>
        Public Function GetSession() As IAuthSession
            Return Host.GetSession(Request, True)
        End Function

        Public Sub SaveSession(session As IAuthSession)
            Host.SaveSession(session, Response)
        End Sub
    End Class

    ''' <summary>An error with its own HTTP status and error code.</summary>
    Friend Class HttpError
        Inherits Exception
        Public Sub New(status As HttpStatusCode, errorCode As String, message As String)
            MyBase.New(message)
            Me.Status = status
            Me.ErrorCode = errorCode
        End Sub
        Public ReadOnly Property Status As HttpStatusCode
        Public ReadOnly Property ErrorCode As String
    End Class
End Namespace

Namespace ServiceStack.WebHost.Endpoints
    Public Class EndpointHostConfig
        Public Property DebugMode As Boolean
    End Class

    Public Interface IPlugin
        Sub Register(appHost As AppHostHttpListenerLongRunningBase)
    End Interface

    ''' <summary>Serves the services of the given assemblies over HttpListener, each request on its own long-running task.</summary>
    Public MustInherit Class AppHostHttpListenerLongRunningBase
        Private Const SessionCookie As String = "ss-id"
        Private ReadOnly _assemblies As Assembly()
        Private ReadOnly _serviceTypes As New List(Of Type)()
        Private ReadOnly _routes As New List(Of (Template As String(), Route As RouteAttribute, RequestType As Type, ServiceType As Type))()
        Private _listener As HttpListener
        Private _basePath As String()
        Private _cache As ICacheClient

        Protected Sub New(serviceName As String, ParamArray assembliesWithServices As Assembly())
            Me.ServiceName = serviceName
            _assemblies = assembliesWithServices
        End Sub

        Public ReadOnly Property ServiceName As String
        Public ReadOnly Property Container As New Funq.Container()
        Public ReadOnly Property Config As New EndpointHostConfig()
        Public ReadOnly Property Plugins As New List(Of IPlugin)()

        Public MustOverride Sub Configure(container As Funq.Container)

        Friend Sub RegisterService(serviceType As Type)
            _serviceTypes.Add(serviceType)
        End Sub

        Public Overridable Sub Init()
            Configure(Container)
            For Each plugin In Plugins.ToList()
                plugin.Register(Me)
            Next
            For Each asm In _assemblies
                Dim types As Type()
                Try
                    types = asm.GetTypes()
                Catch ex As ReflectionTypeLoadException
                    types = ex.Types.Where(Function(t) t IsNot Nothing).ToArray()
                End Try
                _serviceTypes.AddRange(types.Where(Function(t) GetType(IService).IsAssignableFrom(t) AndAlso Not t.IsAbstract))
            Next
            ' Each request DTO that a service method takes brings its Route attributes into the table.
            For Each serviceType In _serviceTypes.Distinct()
                Dim requestTypes = From m In serviceType.GetMethods(BindingFlags.Public Or BindingFlags.Instance)
                                   Where IsVerbName(m.Name) AndAlso m.GetParameters().Length = 1
                                   Select m.GetParameters()(0).ParameterType Distinct
                For Each requestType In requestTypes
                    For Each route In Routes(requestType)
                        ' Only whole-segment {name} placeholders are recognized, so a template
                        ' such as {Path*} matches a single segment literally named that way; the
                        ' library also supports wildcard segments.
                        _routes.Add((Segments(route.Path), route, requestType, serviceType))
                    Next
                Next
            Next
            ' Literal segments win over placeholders: /Things/Count before /Things/{Id}.
            Dim ordered = _routes.OrderBy(Function(r) r.Template.Count(Function(s) Placeholder(s) IsNot Nothing)).ToList()
            _routes.Clear()
            _routes.AddRange(ordered)
            _cache = If(Container.TryResolve(Of ICacheClient)(), New MemoryCacheClient())
        End Sub

        Private Shared Function IsVerbName(name As String) As Boolean
            Return {"Get", "Put", "Post", "Delete", "Patch", "Any"}.Contains(name, StringComparer.OrdinalIgnoreCase)
        End Function

        Public Overridable Sub Start(urlBase As String)
            _listener = New HttpListener()
            _listener.Prefixes.Add(urlBase)
            _basePath = Segments(New Uri(urlBase.Replace("://+", "://localhost").Replace("://*", "://localhost")).AbsolutePath)
            _listener.Start()
            Dim listener = _listener
            Call New Thread(Sub() Listen(listener)) With {.IsBackground = True, .Name = ServiceName}.Start()
        End Sub

        Public Overridable Sub [Stop]()
            If _listener Is Nothing Then Return
            _listener.Close()
            _listener = Nothing
        End Sub

        Private Sub Listen(listener As HttpListener)
            Do While listener.IsListening
                Dim context As HttpListenerContext
                Try
                    context = listener.GetContext()
                Catch ex As Exception When TypeOf ex Is HttpListenerException OrElse TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is InvalidOperationException
                    Exit Do
                End Try
                Task.Factory.StartNew(
                    Sub()
                        Try
                            ProcessRequest(context)
                        Catch ex As Exception
                            Log("Request failed", ex)
                        End Try
                    End Sub, TaskCreationOptions.LongRunning)
            Loop
        End Sub

        Private Shared Sub Log(message As String, ex As Exception)
            LogManager.LogFactory?.GetLogger(GetType(AppHostHttpListenerLongRunningBase))?.Error(message, ex)
        End Sub

        Protected Overridable Sub ProcessRequest(context As HttpListenerContext)
            Dim response = context.Response
            Try
                Dim result = Execute(context)
                If result.Value Is Nothing Then
                    response.StatusCode = CInt(HttpStatusCode.NoContent)
                Else
                    Write(response, HttpStatusCode.OK, result.Value, result.Type)
                End If
            Catch ex As Exception
                Dim e = If(TypeOf ex Is TargetInvocationException AndAlso ex.InnerException IsNot Nothing, ex.InnerException, ex)
                Dim status = StatusOf(e)
                If status >= HttpStatusCode.InternalServerError Then Log("Error in " & context.Request.HttpMethod & " " & context.Request.Url.AbsolutePath, e)
                Dim body As New ErrorResponse With {.ResponseStatus = New ResponseStatus With {
                    .ErrorCode = If(TryCast(e, HttpError)?.ErrorCode, e.GetType().Name),
                    .Message = e.Message,
                    .StackTrace = If(Config.DebugMode, e.ToString(), Nothing)}}
                Write(response, status, body, GetType(ErrorResponse))
            Finally
                response.Close()
            End Try
        End Sub

        Private Shared Function StatusOf(e As Exception) As HttpStatusCode
            If TypeOf e Is HttpError Then Return DirectCast(e, HttpError).Status
            If TypeOf e Is UnauthorizedAccessException Then Return HttpStatusCode.Unauthorized
            If TypeOf e Is ArgumentException OrElse TypeOf e Is SerializationException OrElse TypeOf e Is FormatException Then Return HttpStatusCode.BadRequest
            If TypeOf e Is NotImplementedException OrElse TypeOf e Is NotSupportedException Then Return HttpStatusCode.MethodNotAllowed
            Return HttpStatusCode.InternalServerError
        End Function

        Private Shared Sub Write(response As HttpListenerResponse, status As HttpStatusCode, value As Object, type As Type)
            Dim body = ToXml(value, type)
            response.StatusCode = CInt(status)
            ' Every response is XML in this stub. The library picks the format from the Accept
            ' header, the extension or the format query, with JSON by default.
            response.ContentType = XmlContentType
            response.ContentLength64 = body.Length
            response.OutputStream.Write(body, 0, body.Length)
        End Sub

        ''' <summary>Finds the route, builds the request DTO from body, query and path, checks the session and calls the service method.</summary>
        Private Function Execute(context As HttpListenerContext) As (Value As Object, Type As Type)
            Dim request = context.Request
            Dim verb = request.HttpMethod.ToUpperInvariant()
            Dim path = Segments(request.Url.AbsolutePath)
            If path.Take(_basePath.Length).SequenceEqual(_basePath, StringComparer.OrdinalIgnoreCase) Then path = path.Skip(_basePath.Length).ToArray()
            Dim pathFound = False
            For Each entry In _routes
                Dim values = Match(entry.Template, path)
                If values Is Nothing Then Continue For
                pathFound = True
                If Not AllowsVerb(entry.Route, verb) Then Continue For
                Dim method = If(entry.ServiceType.GetMethod(verb, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase, Nothing, {entry.RequestType}, Nothing),
                                entry.ServiceType.GetMethod("Any", BindingFlags.Public Or BindingFlags.Instance, Nothing, {entry.RequestType}, Nothing))
                If method Is Nothing Then Continue For

                ' Only PUT and POST bodies are read, and only as DataContract XML. The library
                ' chooses the deserializer from the Content-Type and also binds form fields.
                Dim dto = If(request.HasEntityBody AndAlso (verb = "PUT" OrElse verb = "POST"),
                             FromXml(request.InputStream, entry.RequestType), Activator.CreateInstance(entry.RequestType))
                For Each key In request.QueryString.AllKeys
                    SetText(dto, key, request.QueryString(key))
                Next
                For Each pair In values
                    SetText(dto, pair.Key, pair.Value)
                Next

                If entry.ServiceType.IsDefined(GetType(AuthenticateAttribute), True) OrElse method.IsDefined(GetType(AuthenticateAttribute), True) Then
                    Dim session = GetSession(request, False)
                    If session Is Nothing OrElse Not session.IsAuthenticated Then Throw New HttpError(HttpStatusCode.Unauthorized, "Unauthorized", "Not authenticated")
                End If

                Dim service = CreateService(entry.ServiceType, context)
                Try
                    Dim result = method.Invoke(service, {dto})
                    Dim declared = ReturnType(entry.RequestType)
                    Return (result, If(declared IsNot Nothing AndAlso declared.IsInstanceOfType(result), declared, result?.GetType()))
                Finally
                    TryCast(service, IDisposable)?.Dispose()
                End Try
            Next
            If pathFound Then Throw New HttpError(HttpStatusCode.MethodNotAllowed, "MethodNotAllowed", verb & " is not served on " & request.Url.AbsolutePath)
            Throw New HttpError(HttpStatusCode.NotFound, "NotFound", "No route for " & request.Url.AbsolutePath)
        End Function

        Private Shared Function Match(template As String(), path As String()) As Dictionary(Of String, String)
            If template.Length <> path.Length Then Return Nothing
            Dim values As New Dictionary(Of String, String)()
            For i = 0 To template.Length - 1
                Dim name = Placeholder(template(i))
                If name IsNot Nothing Then
                    values(name) = Uri.UnescapeDataString(path(i))
                ElseIf Not String.Equals(template(i), path(i), StringComparison.OrdinalIgnoreCase) Then
                    Return Nothing
                End If
            Next
            Return values
        End Function

        ''' <summary>Constructor injection: each parameter of the widest public constructor comes from the container (and its adapter).</summary>
        Private Function CreateService(serviceType As Type, context As HttpListenerContext) As Object
            ' Only constructor parameters are injected here, and each one must resolve or the call
            ' throws; the library's autowiring also fills public settable properties from the
            ' container.
            Dim ctor = serviceType.GetConstructors().OrderByDescending(Function(c) c.GetParameters().Length).First()
            Dim service = ctor.Invoke(ctor.GetParameters().Select(Function(p) Container.Resolve(p.ParameterType, True)).ToArray())
            Dim base = TryCast(service, Service)
            If base IsNot Nothing Then
                base.Host = Me
                base.Context = context
            End If
            Return service
        End Function

        Friend Function GetSession(request As HttpListenerRequest, create As Boolean) As IAuthSession
            ' Only the ss-id cookie is read. The library also uses an ss-pid cookie for permanent
            ' sessions.
            Dim id = request?.Cookies(SessionCookie)?.Value
            Dim session = If(String.IsNullOrEmpty(id), Nothing, _cache.Get(Of IAuthSession)("urn:iauthsession:" & id))
            If session IsNot Nothing OrElse Not create Then Return session
            Dim feature = Plugins.OfType(Of AuthFeature)().FirstOrDefault()
            session = If(feature?.SessionFactory?.Invoke(), New AuthUserSession())
            session.Id = If(String.IsNullOrEmpty(id), NewSessionId(), id)
            Return session
        End Function

        Friend Sub SaveSession(session As IAuthSession, response As HttpListenerResponse)
            ' The session is cached with no expiry here; the library saves sessions with a session
            ' timeout.
            _cache.Set("urn:iauthsession:" & session.Id, session)
            response?.SetCookie(New Cookie(SessionCookie, session.Id, "/") With {.HttpOnly = True})
        End Sub

        Private Shared Function NewSessionId() As String
            Dim bytes(17) As Byte
            Using rng = RandomNumberGenerator.Create()
                rng.GetBytes(bytes)
            End Using
            Return String.Concat(bytes.Select(Function(b) b.ToString("x2")))
        End Function
    End Class
End Namespace
