' Stand-in for the Microsoft Graph SDK v4 request builders: each request is built as HTTP, signed by the caller's provider and answered by GraphServer.
Imports System.Linq.Expressions
Imports System.Net
Imports System.Net.Http
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json.Serialization

Namespace Microsoft.Graph

    Public Interface IAuthenticationProvider
        Function AuthenticateRequestAsync(request As HttpRequestMessage) As Task
    End Interface

    Public Enum BodyType
        Text
        Html
    End Enum

    Public Class ItemBody
        Public Property ContentType As BodyType?
        Public Property Content As String
    End Class

    Public Class EmailAddress
        Public Property Address As String
        Public Property Name As String
    End Class

    Public Class Recipient
        Public Property EmailAddress As EmailAddress
    End Class

    Public Class Message
        Public Property Id As String
        Public Property Subject As String
        Public Property InternetMessageId As String
        Public Property SentDateTime As DateTimeOffset?
        Public Property Body As ItemBody
        Public Property ToRecipients As IEnumerable(Of Recipient)
    End Class

    Public Class Attachment
        Public Property Id As String
        <JsonProperty("@odata.type")>
        Public Property ODataType As String
        Public Property Name As String
        Public Property ContentType As String
        Public Property IsInline As Boolean?
    End Class

    Public Class FileAttachment
        Inherits Attachment
        Public Property ContentBytes As Byte()
        Public Property ContentId As String
        Public Sub New()
            ODataType = "#microsoft.graph.fileAttachment"
        End Sub
    End Class

    Public Class ServiceException
        Inherits Exception
        ''' <summary>
        ''' The error code is a property of its own in this stub, while the SDK's ServiceException
        ''' carries it inside its Error object, as Error.Code.
        ''' </summary>
        Public ReadOnly Property StatusCode As HttpStatusCode
        Public ReadOnly Property Code As String
        Public Sub New(statusCode As HttpStatusCode, code As String, message As String)
            MyBase.New("Code: " & code & vbCrLf & "Message: " & message)
            Me.StatusCode = statusCode
            Me.Code = code
        End Sub
    End Class

    Public Class GraphServiceClient
        Public Property BaseUrl As String = "https://graph.microsoft.com/v1.0"
        Public ReadOnly Property AuthenticationProvider As IAuthenticationProvider

        Friend Shared ReadOnly Json As New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore,
            .ContractResolver = New CamelCasePropertyNamesContractResolver(), .Converters = {New StringEnumConverter(New CamelCaseNamingStrategy())}}

        Public Sub New(authenticationProvider As IAuthenticationProvider)
            Me.AuthenticationProvider = authenticationProvider
        End Sub

        Public ReadOnly Property Users As GraphServiceUsersCollectionRequestBuilder
            Get
                Return New GraphServiceUsersCollectionRequestBuilder(Me, BaseUrl & "/users")
            End Get
        End Property

        ''' <summary>Serialises the body (nulls left out, so a PATCH carries only the fields set), lets the provider sign the request and answers it.</summary>
        Friend Async Function SendAsync(method As HttpMethod, url As String, body As Object, cancellationToken As CancellationToken) As Task(Of JToken)
            Using request As New HttpRequestMessage(method, url)
                If body IsNot Nothing Then request.Content = New StringContent(JsonConvert.SerializeObject(body, Json), System.Text.Encoding.UTF8, "application/json")
                Await AuthenticationProvider.AuthenticateRequestAsync(request)
                ' The token is checked once here, after signing, and is not passed on to the
                ' handler, while the SDK hands it to the HTTP send so that cancellation can also
                ' stop a request in flight.
                cancellationToken.ThrowIfCancellationRequested()
                Return Await GraphServer.HandleAsync(request)
            End Using
        End Function
    End Class

    Public Class RequestBuilderBase
        Protected ReadOnly Client As GraphServiceClient
        Public ReadOnly Property RequestUrl As String
        Friend Sub New(client As GraphServiceClient, url As String)
            Me.Client = client
            RequestUrl = url
        End Sub
    End Class

    Public Class GraphServiceUsersCollectionRequestBuilder
        Inherits RequestBuilderBase
        Friend Sub New(client As GraphServiceClient, url As String)
            MyBase.New(client, url)
        End Sub
        Default Public ReadOnly Property Item(id As String) As UserRequestBuilder
            Get
                Return New UserRequestBuilder(Client, RequestUrl & "/" & Uri.EscapeDataString(id))
            End Get
        End Property
    End Class

    Public Class UserRequestBuilder
        Inherits RequestBuilderBase
        Friend Sub New(client As GraphServiceClient, url As String)
            MyBase.New(client, url)
        End Sub
        Public ReadOnly Property MailFolders As UserMailFoldersCollectionRequestBuilder
            Get
                Return New UserMailFoldersCollectionRequestBuilder(Client, RequestUrl & "/mailFolders")
            End Get
        End Property
        Public ReadOnly Property Messages As MessagesCollectionRequestBuilder
            Get
                Return New MessagesCollectionRequestBuilder(Client, RequestUrl & "/messages")
            End Get
        End Property
    End Class

    Public Class UserMailFoldersCollectionRequestBuilder
        Inherits RequestBuilderBase
        Friend Sub New(client As GraphServiceClient, url As String)
            MyBase.New(client, url)
        End Sub
        Public ReadOnly Property SentItems As MailFolderRequestBuilder
            Get
                Return New MailFolderRequestBuilder(Client, RequestUrl & "/SentItems")
            End Get
        End Property
    End Class

    Public Class MailFolderRequestBuilder
        Inherits RequestBuilderBase
        Friend Sub New(client As GraphServiceClient, url As String)
            MyBase.New(client, url)
        End Sub
        Public ReadOnly Property Messages As MessagesCollectionRequestBuilder
            Get
                Return New MessagesCollectionRequestBuilder(Client, RequestUrl & "/messages")
            End Get
        End Property
    End Class

    Public Class MessagesCollectionRequestBuilder
        Inherits RequestBuilderBase
        Friend Sub New(client As GraphServiceClient, url As String)
            MyBase.New(client, url)
        End Sub
        Public Function Request() As MessagesCollectionRequest
            Return New MessagesCollectionRequest(Client, RequestUrl)
        End Function
        Default Public ReadOnly Property Item(id As String) As MessageRequestBuilder
            Get
                Return New MessageRequestBuilder(Client, RequestUrl & "/" & Uri.EscapeDataString(id))
            End Get
        End Property
    End Class

    Public Class MessagesCollectionPage
        Inherits List(Of Message)
    End Class

    ''' <summary>GET of a message collection with $filter and $select as query options (the filter text goes into the URL as given).</summary>
    Public Class MessagesCollectionRequest
        Inherits RequestBuilderBase
        Private _filter, _select As String
        Friend Sub New(client As GraphServiceClient, url As String)
            MyBase.New(client, url)
        End Sub

        Public Function Filter(value As String) As MessagesCollectionRequest
            _filter = value
            Return Me
        End Function

        Public Function [Select](value As String) As MessagesCollectionRequest
            _select = value
            Return Me
        End Function

        ''' <summary>The properties of an anonymous type (or the one member) that the expression builds, in camel case.</summary>
        Public Function [Select](Of T)(selectExpression As Expression(Of Func(Of Message, T))) As MessagesCollectionRequest
            Dim body = selectExpression.Body
            Dim names = If(TypeOf body Is NewExpression, DirectCast(body, NewExpression).Members.Select(Function(m) m.Name),
                {DirectCast(If(TryCast(body, UnaryExpression)?.Operand, body), MemberExpression).Member.Name})
            _select = String.Join(",", names.Select(Function(n) Char.ToLowerInvariant(n(0)) & n.Substring(1)))
            Return Me
        End Function

        Public Async Function GetAsync(Optional cancellationToken As CancellationToken = Nothing) As Task(Of MessagesCollectionPage)
            Dim query As New List(Of String)
            If _filter IsNot Nothing Then query.Add("$filter=" & _filter)
            If _select IsNot Nothing Then query.Add("$select=" & _select)
            Dim result = Await Client.SendAsync(HttpMethod.Get, RequestUrl & If(query.Count > 0, "?" & String.Join("&", query), ""), Nothing, cancellationToken)
            Dim page As New MessagesCollectionPage
            ' Only the value array is read, so an @odata.nextLink in the reply is dropped and the
            ' page has no NextPageRequest, unlike the SDK's collection page, which lets the caller
            ' fetch further pages.
            page.AddRange(result("value").Select(Function(v) v.ToObject(Of Message)(JsonSerializer.Create(GraphServiceClient.Json))))
            Return page
        End Function
    End Class

    Public Class MessageRequestBuilder
        Inherits RequestBuilderBase
        Friend Sub New(client As GraphServiceClient, url As String)
            MyBase.New(client, url)
        End Sub
        Public Function Request() As MessageRequest
            Return New MessageRequest(Client, RequestUrl)
        End Function
        Public ReadOnly Property Attachments As MessageAttachmentsCollectionRequestBuilder
            Get
                Return New MessageAttachmentsCollectionRequestBuilder(Client, RequestUrl & "/attachments")
            End Get
        End Property
    End Class

    Public Class MessageRequest
        Inherits RequestBuilderBase
        Friend Sub New(client As GraphServiceClient, url As String)
            MyBase.New(client, url)
        End Sub
        Public Async Function UpdateAsync(messageToUpdate As Message, Optional cancellationToken As CancellationToken = Nothing) As Task(Of Message)
            Return (Await Client.SendAsync(New HttpMethod("PATCH"), RequestUrl, messageToUpdate, cancellationToken)).ToObject(Of Message)(JsonSerializer.Create(GraphServiceClient.Json))
        End Function
    End Class

    Public Class MessageAttachmentsCollectionRequestBuilder
        Inherits RequestBuilderBase
        Friend Sub New(client As GraphServiceClient, url As String)
            MyBase.New(client, url)
        End Sub
        Public Function Request() As MessageAttachmentsCollectionRequest
            Return New MessageAttachmentsCollectionRequest(Client, RequestUrl)
        End Function
    End Class

    Public Class MessageAttachmentsCollectionRequest
        Inherits RequestBuilderBase
        Friend Sub New(client As GraphServiceClient, url As String)
            MyBase.New(client, url)
        End Sub
        Public Async Function AddAsync(attachment As Attachment, Optional cancellationToken As CancellationToken = Nothing) As Task(Of Attachment)
            ' The reply always becomes a FileAttachment, whatever its @odata.type says, while the
            ' SDK deserialises it to the derived attachment type that @odata.type names.
            Return (Await Client.SendAsync(HttpMethod.Post, RequestUrl, attachment, cancellationToken)).ToObject(Of FileAttachment)(JsonSerializer.Create(GraphServiceClient.Json))
        End Function
    End Class
End Namespace
