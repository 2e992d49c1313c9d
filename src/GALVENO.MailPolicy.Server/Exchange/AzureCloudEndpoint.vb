' Maps an AzureCloudType to the host names and app registration credentials used for that Azure
' cloud. GetAzureCloudEndpoint builds a new AzureCloudEndpoint on each call, so a caller may
' change its fields without affecting any other caller.
Namespace Exchange
Public Class AzureCloudEndpoint
    ''' <summary>
    ''' The endpoint fields hold bare host names with no scheme or path, so callers must add the
    ''' scheme and any path themselves.
    ''' </summary>
    Public OfficeEndpoint As String
    Public OAuthEndpoint As String
    Public GraphEndpoint As String
    ''' <summary>
    ''' Each cloud carries two credential pairs: one for the main cloud app and one for the updater
    ''' app.
    ''' </summary>
    Public CloudAppClientId As String
    Public CloudAppClientSecret As String
    Public CloudUpdaterAppClientId As String
    Public CloudUpdaterAppClientSecret As String

    Public Shared Function GetAzureCloudEndpoint(cloudType As Exchange.AzureCloudType) As AzureCloudEndpoint
        Select Case cloudType
            Case Exchange.AzureCloudType.AzureGermanCloud
                Return New AzureCloudEndpoint() With {
                    .OfficeEndpoint = "outlook.office.de",
                    .OAuthEndpoint = "login.microsoftonline.de",
                    .GraphEndpoint = "graph.cloudapi.de",
                    .CloudAppClientId = "<german-cloud-app-client-id>",
                    .CloudAppClientSecret = "<german-cloud-app-client-secret>",
                    .CloudUpdaterAppClientId = "<german-cloud-updater-app-client-id>",
                    .CloudUpdaterAppClientSecret = "<german-cloud-updater-app-client-secret>"
                }

            Case Exchange.AzureCloudType.AzureChinaCloud
                Return New AzureCloudEndpoint() With {
                    .OfficeEndpoint = "partner.outlook.cn",
                    .OAuthEndpoint = "login.chinacloudapi.cn",
                    .GraphEndpoint = "graph.chinacloudapi.cn",
                    .CloudAppClientId = "",
                    .CloudAppClientSecret = "",
                    .CloudUpdaterAppClientId = "",
                    .CloudUpdaterAppClientSecret = ""
                }

            ' US Government has its own Outlook and login hosts but shares the Graph host with the
            ' global cloud.
            Case Exchange.AzureCloudType.AzureUSGovernment
                Return New AzureCloudEndpoint() With {
                    .OfficeEndpoint = "outlook.office365.us",
                    .OAuthEndpoint = "login-us.microsoftonline.com",
                    .GraphEndpoint = "graph.windows.net",
                    .CloudAppClientId = "",
                    .CloudAppClientSecret = "",
                    .CloudUpdaterAppClientId = "",
                    .CloudUpdaterAppClientSecret = ""
                }

            ' Any value not matched above, including an undefined enum value, falls back to the
            ' global endpoints and credentials.
            Case Else
                Return New AzureCloudEndpoint() With {
                    .OfficeEndpoint = "outlook.office365.com",
                    .OAuthEndpoint = "login.microsoftonline.com",
                    .GraphEndpoint = "graph.windows.net",
                    .CloudAppClientId = "<global-cloud-app-client-id>",
                    .CloudAppClientSecret = "<global-cloud-app-client-secret>",
                    .CloudUpdaterAppClientId = "<global-cloud-updater-app-client-id>",
                    .CloudUpdaterAppClientSecret = "<global-cloud-updater-app-client-secret>"
                }
        End Select
    End Function


End Class
End Namespace
