' Stand-in for ServiceStack v3 ServiceClient.Web: an XML (DataContractSerializer) REST client that builds URLs from the DTOs' Route attributes.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports ServiceStack.ServiceHost
Imports ServiceStack.ServiceInterface.ServiceModel

Namespace ServiceStack.ServiceClient.Web
    Public Class XmlServiceClient
        Public Sub New(baseUri As String)
            Me.BaseUri = baseUri.TrimEnd("/"c)
        End Sub

        Public Property BaseUri As String
        Public Property CookieContainer As New CookieContainer()

        Public Function [Get](Of TResponse)(request As IReturn(Of TResponse)) As TResponse
            Return Cast(Of TResponse)(Send("GET", request, GetType(TResponse)))
        End Function

        Public Function Put(Of TResponse)(request As IReturn(Of TResponse)) As TResponse
            Return Cast(Of TResponse)(Send("PUT", request, GetType(TResponse)))
        End Function

        Public Sub Put(request As IReturnVoid)
            Send("PUT", request, Nothing)
        End Sub

        Public Function Post(Of TResponse)(request As IReturn(Of TResponse)) As TResponse
            Return Cast(Of TResponse)(Send("POST", request, GetType(TResponse)))
        End Function

        Private Shared Function Cast(Of T)(value As Object) As T
            If value Is Nothing Then Return Nothing
            Return DirectCast(value, T)
        End Function

        ''' <summary>Picks the route that allows the verb and has the most placeholders, all of them filled from the DTO.</summary>
        Private Shared Function RelativeUrl(request As Object, verb As String) As String
            Dim type = request.GetType()
            Dim used As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim candidates = From r In Routes(type)
                             Let names = Regex.Matches(r.Path, "\{(\w+)\}").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToList()
                             Where names.All(Function(n) FindProperty(type, n)?.GetValue(request) IsNot Nothing)
                             Order By AllowsVerb(r, verb) Descending, names.Count Descending
                             Select r.Path
            Dim template = candidates.FirstOrDefault()
            If template Is Nothing Then Throw New InvalidOperationException("No route of " & type.Name & " can be filled from the request")
            Dim url = Regex.Replace(template, "\{(\w+)\}",
                Function(m)
                    used.Add(m.Groups(1).Value)
                    Return Uri.EscapeDataString(ToText(FindProperty(type, m.Groups(1).Value).GetValue(request)))
                End Function)
            If verb = "GET" OrElse verb = "DELETE" Then
                Dim query = From p In type.GetProperties()
                            Where p.CanRead AndAlso p.GetIndexParameters().Length = 0 AndAlso IsSimple(p.PropertyType) AndAlso Not used.Contains(p.Name)
                            Let v = p.GetValue(request)
                            Where v IsNot Nothing
                            Select p.Name & "=" & Uri.EscapeDataString(ToText(v))
                If query.Any() Then url &= "?" & String.Join("&", query)
            End If
            Return url
        End Function

        Private Function Send(verb As String, request As Object, responseType As Type) As Object
            Dim http = DirectCast(WebRequest.Create(BaseUri & RelativeUrl(request, verb)), HttpWebRequest)
            http.Method = verb
            http.Accept = XmlContentType
            http.CookieContainer = CookieContainer
            If verb = "PUT" OrElse verb = "POST" Then
                Dim body = ToXml(request, request.GetType())
                http.ContentType = XmlContentType
                http.ContentLength = body.Length
                Using s = http.GetRequestStream()
                    s.Write(body, 0, body.Length)
                End Using
            End If
            Try
                Using response = DirectCast(http.GetResponse(), HttpWebResponse)
                    If responseType Is Nothing OrElse response.StatusCode = HttpStatusCode.NoContent OrElse response.ContentLength = 0 Then Return Nothing
                    Using s = response.GetResponseStream()
                        Return FromXml(s, responseType)
                    End Using
                End Using
            Catch ex As WebException When TypeOf ex.Response Is HttpWebResponse
                Using response = DirectCast(ex.Response, HttpWebResponse)
                    Dim text = New StreamReader(response.GetResponseStream(), Encoding.UTF8).ReadToEnd()
                    Dim status As ResponseStatus = Nothing
                    Try
                        status = DirectCast(FromXml(New MemoryStream(Encoding.UTF8.GetBytes(text)), GetType(ErrorResponse)), ErrorResponse).ResponseStatus
                    Catch
                    End Try
                    ' A response type that carries a ResponseStatus (AuthResponse) gets the error in it instead of an exception.
                    Dim holder = If(responseType Is Nothing, Nothing, responseType.GetProperty("ResponseStatus"))
                    ' In this stub such a response type takes the error instead of an exception,
                    ' whereas ServiceStack's clients throw WebServiceException for every error
                    ' status, whatever the response type.
                    If status IsNot Nothing AndAlso holder IsNot Nothing AndAlso holder.PropertyType Is GetType(ResponseStatus) Then
                        Dim dto = Activator.CreateInstance(responseType)
                        holder.SetValue(dto, status)
                        Return dto
                    End If
                    Throw New WebServiceException(CInt(response.StatusCode), response.StatusDescription, status, text, ex)
                End Using
            End Try
        End Function
    End Class

    Public Class WebServiceException
        Inherits Exception

        Public Sub New(statusCode As Integer, statusDescription As String, status As ResponseStatus, responseBody As String, inner As Exception)
            MyBase.New(If(status?.Message, statusDescription), inner)
            Me.StatusCode = statusCode
            Me.StatusDescription = statusDescription
            Me.ResponseStatus = status
            Me.ResponseBody = responseBody
        End Sub

        Public ReadOnly Property StatusCode As Integer
        Public ReadOnly Property StatusDescription As String
        Public ReadOnly Property ResponseStatus As ResponseStatus
        Public ReadOnly Property ResponseBody As String

        Public ReadOnly Property ErrorCode As String
            Get
                Return If(ResponseStatus?.ErrorCode, StatusDescription)
            End Get
        End Property
    End Class
End Namespace
