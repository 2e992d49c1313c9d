''' <summary>
''' Lists service states; Ready is 0 and so the default value.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Enum TransportAgentServiceState
    Ready
    LicenseExpired
    ActiveDirectoryError
End Enum
