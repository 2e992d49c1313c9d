' Stand-in for ServiceStack v3: the shared contracts (routes, return markers, Auth DTOs, response status) and the XML wire helpers.
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Runtime.Serialization
Imports System.Text
Imports System.Xml
Imports ServiceStack.ServiceHost

Namespace ServiceStack.ServiceHost
    <AttributeUsage(AttributeTargets.Class, AllowMultiple:=True, Inherited:=True)>
    Public Class RouteAttribute
        Inherits Attribute
        Public Sub New(path As String)
            Me.New(path, Nothing)
        End Sub
        Public Sub New(path As String, verbs As String)
            Me.Path = path
            Me.Verbs = verbs
        End Sub
        Public Property Path As String
        Public Property Verbs As String
    End Class

    Public Interface IReturn
    End Interface

    Public Interface IReturn(Of T)
        Inherits IReturn
    End Interface

    Public Interface IReturnVoid
        Inherits IReturn
    End Interface

    Public Interface IService
    End Interface
End Namespace

Namespace ServiceStack.ServiceInterface.ServiceModel
    <DataContract(Namespace:=Wire.TypesNamespace)>
    Public Class ResponseStatus
        ''' <summary>
        ''' This stub lacks the Errors list of per-field errors that the library's ResponseStatus
        ''' carries.
        ''' </summary>
        <DataMember(Order:=1)> Public Property ErrorCode As String
        <DataMember(Order:=2)> Public Property Message As String
        <DataMember(Order:=3)> Public Property StackTrace As String
    End Class

    <DataContract(Namespace:=Wire.TypesNamespace)>
    Public Class ErrorResponse
        <DataMember> Public Property ResponseStatus As ResponseStatus
    End Class
End Namespace

Namespace ServiceStack.Common.ServiceClient.Web
    <Route("/auth")>
    <Route("/auth/{provider}")>
    <DataContract(Namespace:=Wire.TypesNamespace)>
    Public Class Auth
        Implements IReturn(Of AuthResponse)
        ''' <summary>
        ''' This stub has only these four members; the library's Auth DTO also carries members for
        ''' other providers, such as oauth_token and nonce.
        ''' </summary>
        <DataMember(Order:=1)> Public Property provider As String
        <DataMember(Order:=2)> Public Property UserName As String
        <DataMember(Order:=3)> Public Property Password As String
        <DataMember(Order:=4)> Public Property RememberMe As Boolean?
    End Class

    <DataContract(Namespace:=Wire.TypesNamespace)>
    Public Class AuthResponse
        ''' <summary>
        ''' The library's AuthResponse also has ReferrerUrl, which this stub omits.
        ''' </summary>
        <DataMember(Order:=1)> Public Property SessionId As String
        <DataMember(Order:=2)> Public Property UserName As String
        <DataMember(Order:=3)> Public Property ResponseStatus As ServiceInterface.ServiceModel.ResponseStatus
    End Class
End Namespace

Namespace ServiceStack
    Friend Module Wire
        Public Const TypesNamespace As String = "http://schemas.servicestack.net/types"
        Public Const XmlContentType As String = "application/xml"

        Public Function Segments(path As String) As String()
            Return path.Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)
        End Function

        Public Function AllowsVerb(route As RouteAttribute, verb As String) As Boolean
            If String.IsNullOrWhiteSpace(route.Verbs) Then Return True
            Return route.Verbs.Split(","c).Any(Function(v) String.Equals(v.Trim(), verb, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function Placeholder(segment As String) As String
            ' The length check rejects "{}", so an empty name is never returned as a placeholder.
            If segment.Length > 2 AndAlso segment.StartsWith("{") AndAlso segment.EndsWith("}") Then Return segment.Substring(1, segment.Length - 2)
            Return Nothing
        End Function

        Public Function Routes(dtoType As Type) As RouteAttribute()
            Return dtoType.GetCustomAttributes(GetType(RouteAttribute), True).Cast(Of RouteAttribute)().ToArray()
        End Function

        ''' <summary>The T of the IReturn(Of T) a request DTO implements, or Nothing.</summary>
        Public Function ReturnType(dtoType As Type) As Type
            Dim i = dtoType.GetInterfaces().FirstOrDefault(Function(x) x.IsGenericType AndAlso x.GetGenericTypeDefinition() Is GetType(IReturn(Of )))
            Return i?.GetGenericArguments()(0)
        End Function

        Public Function FindProperty(type As Type, name As String) As PropertyInfo
            Return type.GetProperty(name, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
        End Function

        Public Function IsSimple(type As Type) As Boolean
            type = If(Nullable.GetUnderlyingType(type), type)
            Return type.IsPrimitive OrElse type.IsEnum OrElse type Is GetType(String) OrElse type Is GetType(Decimal) OrElse
                type Is GetType(DateTime) OrElse type Is GetType(Guid) OrElse type Is GetType(TimeSpan)
        End Function

        Public Function ToText(value As Object) As String
            If TypeOf value Is DateTime Then Return DirectCast(value, DateTime).ToString("o", CultureInfo.InvariantCulture)
            Return Convert.ToString(value, CultureInfo.InvariantCulture)
        End Function

        Public Function FromText(text As String, type As Type) As Object
            type = If(Nullable.GetUnderlyingType(type), type)
            If type Is GetType(String) Then Return text
            If type.IsEnum Then Return [Enum].Parse(type, text, True)
            If type Is GetType(Guid) Then Return New Guid(text)
            If type Is GetType(TimeSpan) Then Return TimeSpan.Parse(text, CultureInfo.InvariantCulture)
            If type Is GetType(DateTime) Then Return DateTime.Parse(text, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind)
            Return Convert.ChangeType(text, type, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Sets a simple-typed public property by case-insensitive name; other names are ignored.</summary>
        Public Sub SetText(target As Object, name As String, text As String)
            Dim p = If(name Is Nothing, Nothing, FindProperty(target.GetType(), name))
            If p IsNot Nothing AndAlso p.CanWrite AndAlso IsSimple(p.PropertyType) Then p.SetValue(target, FromText(text, p.PropertyType))
        End Sub

        Public Function ToXml(value As Object, type As Type) As Byte()
            Using ms As New MemoryStream()
                Using writer = XmlDictionaryWriter.CreateTextWriter(ms, New UTF8Encoding(False), False)
                    Call New DataContractSerializer(type).WriteObject(writer, value)
                End Using
                Return ms.ToArray()
            End Using
        End Function

        Public Function FromXml(stream As Stream, type As Type) As Object
            Using reader = XmlDictionaryReader.CreateTextReader(stream, XmlDictionaryReaderQuotas.Max)
                Return New DataContractSerializer(type).ReadObject(reader)
            End Using
        End Function
    End Module
End Namespace

Namespace ServiceStack.Common
    Public Module DictionaryExtensions
        <System.Runtime.CompilerServices.Extension()>
        Public Function GetValueOrDefault(Of TKey, TValue)(dictionary As Dictionary(Of TKey, TValue), key As TKey) As TValue
            Dim value As TValue = Nothing
            dictionary.TryGetValue(key, value)
            Return value
        End Function
    End Module
End Namespace
