' Exposes the policy server's remote administration API to the client side over ServiceStack's XML
' service client. Login creates the client that every other call reuses, so Login must run first.
' Each setting travels in a request type that serves both directions: GET with an empty request
' reads the value back typed, and PUT with the value in Data stores it. Mail processing,
' disclaimer tests, statistics reset, password change and server or transport agent info go
' through the same client.
Imports GALVENO.MailPolicy.Core.Filters
Imports ServiceStack.Common.ServiceClient.Web
Imports ServiceStack.ServiceClient.Web
Imports ServiceStack.ServiceHost

Public Class ApiServer
    Implements IMyServer, IMySettings

    ''' <summary>
    ''' Created only by Login. It stays Nothing until then, so calling any other member first raises
    ''' NullReferenceException.
    ''' </summary>
    Private _client As XmlServiceClient

    ''' <summary>
    ''' Replaces any earlier client, so a second Login points all later calls at the new uri. The
    ''' password is sent as the result of Utils.GetMd5Hash, and success means the response status
    ''' carries no error code.
    ''' </summary>
    Public Function Login(uri As String, user As String, password As String) As Boolean Implements IMyServer.Login
        _client = New XmlServiceClient(uri)
        Try
            Dim response = _client.Post(New Auth() With {.UserName = user, .Password = Utils.GetMd5Hash(password)})
            Return String.IsNullOrEmpty(response.ResponseStatus.ErrorCode)
        Catch ex As Exception
            Throw
        End Try
    End Function

#Region "IMySettings"
    ''' <summary>
    ''' SettingsRequest is also used by ExportSettingsToXML. Here the XML goes in Data together with
    ''' the Replace flag, sent by PUT.
    ''' </summary>
    Public Sub ImportSettingsToXML(xml As String, replace As Boolean) Implements IMySettings.ImportSettingsToXML
        _client.Put(Of String)(New SettingsRequest() With {.Data = xml, .Replace = replace})
    End Sub

    Public Sub SetActiveDirectoryOptions(item As ActiveDirectoryOptions) Implements IMySettings.SetActiveDirectoryOptions
        _client.Put(Of ActiveDirectoryOptions)(New ActiveDirectoryOptionsRequest() With {.Data = item})
    End Sub

    Public Sub SetReportingPotions(item As ReportingOptions) Implements IMySettings.SetReportingPotions
        _client.Put(Of ReportingOptions)(New ReportingOptionsRequest() With {.Data = item})
    End Sub

    Public Sub SetLicensingOptions(item As LicensingOptions) Implements IMySettings.SetLicensingOptions
        _client.Put(Of LicensingOptions)(New LicensingOptionsRequest() With {.Data = item})
    End Sub

    ''' <summary>
    ''' ToList turns the sequence into the List(Of Rule) the request carries. A Nothing argument
    ''' makes ToList throw ArgumentNullException before anything is sent.
    ''' </summary>
    Public Sub SetRules(item As IEnumerable(Of Rule)) Implements IMySettings.SetRules
        _client.Put(Of List(Of Rule))(New RulesRequest() With {.Data = item.ToList()})
    End Sub

    Public Sub SetUserFilters(item As IEnumerable(Of UserFilter)) Implements IMySettings.SetUserFilters
        _client.Put(Of List(Of UserFilter))(New UserFiltersRequest() With {.Data = item.ToList()})
    End Sub

    Public Sub SetWordFilters(list As IEnumerable(Of WordFilter)) Implements IMySettings.SetWordFilters
        _client.Put(Of List(Of WordFilter))(New WordFiltersRequest() With {.Data = list.ToList()})
    End Sub

    Public Function ExportSettingsToXML() As String Implements IMySettings.ExportSettingsToXML
        Return _client.Get(Of String)(New SettingsRequest())
    End Function

    Public Function GetActiveDirectoryOptions() As ActiveDirectoryOptions Implements IMySettings.GetActiveDirectoryOptions
        Return _client.Get(Of ActiveDirectoryOptions)(New ActiveDirectoryOptionsRequest())
    End Function

    Public Function GetLicensingOptions() As LicensingOptions Implements IMySettings.GetLicensingOptions
        Return _client.Get(Of LicensingOptions)(New LicensingOptionsRequest())
    End Function

    Public Function GetReportingPotions() As ReportingOptions Implements IMySettings.GetReportingPotions
        Return _client.Get(Of ReportingOptions)(New ReportingOptionsRequest())
    End Function

    Public Function GetRules() As List(Of Rule) Implements IMySettings.GetRules
        Return _client.Get(Of List(Of Rule))(New RulesRequest())
    End Function

    Public Function GetUserFilters() As List(Of UserFilter) Implements IMySettings.GetUserFilters
        Return _client.Get(Of List(Of UserFilter))(New UserFiltersRequest())
    End Function

    Public Function GetWordFilters() As List(Of WordFilter) Implements IMySettings.GetWordFilters
        Return _client.Get(Of List(Of WordFilter))(New WordFiltersRequest())
    End Function

    Public Sub ClearADCache() Implements IMyServer.ClearADCache
    End Sub

#End Region

    ''' <summary>
    ''' Uses the untyped Put, so no response value is read.
    ''' </summary>
    Public Sub ResetStatistic() Implements IMyServer.ResetStatistic
        _client.Put(New ResetStatisticsRequest())
    End Sub

    ''' <summary>
    ''' Sends the same MailProcessingRequest as EnableMailProcessing and DisableMailProcessing, with
    ''' the flag taken from the caller.
    ''' </summary>
    Public Sub SetMailProcessing(enabled As Boolean) Implements IMyServer.SetMailProcessing
        _client.Put(Of Boolean)(New MailProcessingRequest() With {.Enabled = enabled})
    End Sub

    ''' <summary>
    ''' The Boolean result is the server's reply to the PUT, not a local check.
    ''' </summary>
    Public Function TestDisclaimer(test As TestDisclaimerOptions) As Boolean Implements IMyServer.TestDisclaimer
        Return _client.Put(Of Boolean)(New TestDisclaimerRequest() With {.Data = test})
    End Function

    Public Function GetTransportAgentInfo() As TransportAgentInfo Implements IMyServer.GetTransportAgentInfo
        Return _client.Get(Of TransportAgentInfo)(New TransportAgentRequest())
    End Function

    Public Function GetServerInfo() As ServerInfo Implements IMyServer.GetServerInfo
        Return _client.Get(Of ServerInfo)(New ServerInfoRequest())
    End Function

    Public Function GetExchangeOptions() As ExchangeOptions Implements IMySettings.GetExchangeOptions
        Return _client.Get(Of ExchangeOptions)(New ExchangeOptionsRequest())
    End Function

    Public Sub SetExchangeOptions(item As ExchangeOptions) Implements IMySettings.SetExchangeOptions
        _client.Put(Of ExchangeOptions)(New ExchangeOptionsRequest() With {.Data = item})
    End Sub

    ''' <summary>
    ''' Both passwords go into the request as given; only Login passes a password through
    ''' Utils.GetMd5Hash.
    ''' </summary>
    Public Function ChangeLogin(oldPassword As String, newPassword As String) As Boolean Implements IMySettings.ChangeLogin
        Return _client.Put(Of Boolean)(New ChangeLoginRequest() With {.OldPassword = oldPassword, .NewPassword = newPassword})
    End Function

    ''' <summary>
    ''' Same as SetMailProcessing(True), but not part of either interface.
    ''' </summary>
    Public Sub EnableMailProcessing()
        _client.Put(Of Boolean)(New MailProcessingRequest() With {.Enabled = True})
    End Sub

    Public Sub DisableMailProcessing()
        _client.Put(Of Boolean)(New MailProcessingRequest() With {.Enabled = False})
    End Sub

    Public Sub SetDisclaimerOptions(item As DisclaimerOptions) Implements IMySettings.SetDisclaimerOptions
        _client.Put(Of DisclaimerOptions)(New DisclaimerOptionsRequest() With {.Data = item})
    End Sub

    Public Function GetDisclaimerOptions() As DisclaimerOptions Implements IMySettings.GetDisclaimerOptions
        Return _client.Get(Of DisclaimerOptions)(New DisclaimerOptionsRequest())
    End Function

    Public Sub SetSystemOptions(item As SystemOptions) Implements IMySettings.SetSystemOptions
        _client.Put(Of SystemOptions)(New SystemOptionsRequest() With {.Data = item})
    End Sub

    Public Function GetSystemOptions() As SystemOptions Implements IMySettings.GetSystemOptions
        Return _client.Get(Of SystemOptions)(New SystemOptionsRequest())
    End Function

    ''' <summary>
    ''' Available only on ApiServer itself, since it implements no interface member.
    ''' </summary>
    Public Function GetMailFlowItems() As List(Of MailFlowItem)
        Return _client.Get(Of List(Of MailFlowItem))(New MailFlowItemsRequest())
    End Function

End Class
