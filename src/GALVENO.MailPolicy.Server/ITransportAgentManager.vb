''' <summary>
''' Installs and switches the component that hands mail to the server (Exchange transport agent or
''' SMTP event sink).
''' </summary>
Public Interface ITransportAgentManager
    Property Installed As Boolean
    Property Enabled As Boolean
    ReadOnly Property IsEnabled As Boolean
    Sub Enable()
    Sub Disable()
End Interface
