Namespace Exchange
    ''' <summary>
    ''' The Microsoft clouds AzureCloudEndpoint knows; any other value means the global cloud.
    ''' </summary>
    Public Enum AzureCloudType
        AzureGlobalCloud
        AzureGermanCloud
        AzureChinaCloud
        AzureUSGovernment
    End Enum
End Namespace
