''' <summary>
''' The console's globals: language, debug and log switches, the EWS session and the current user.
''' </summary>
Public Module modVar
    ''' <summary>
    ''' Taken from the current UI culture's name, for example "de-DE".
    ''' </summary>
    Public INI_StartUpLanguage As String = Globalization.CultureInfo.CurrentUICulture.Name
    Public DebugMode As Boolean = False
    ''' <summary>
    ''' The EWS session. sNotifier.SubscribeService refuses to start while this is Nothing.
    ''' </summary>
    Public cWServiceMailbox As clsServiceMailbox
    Public ColNeedInput As Color = Color.LightYellow
    ''' <summary>
    ''' Starts from the Windows logon name, used both as the login and as sAMAccountName.
    ''' </summary>
    Public CurrentUser As New User(Environment.UserName) With {.sAMAccountName = Environment.UserName}
    Public InternLogFile As String = String.Empty
    Public LogFile As String = String.Empty
    Public sLog As New List(Of String)
    Public ErrArray() As String = {}
    Public ForceDebug As Boolean = False
    Public noInfoLog As Boolean = False
    Public DebugOnlyErrors As Boolean = False
    Public EventVwr As Boolean = False
    Public ShowMessageBoxOnMessage As Boolean = False
    Public myErrorValue_Error As Boolean = False
    Public myEMailMessageBody As String = String.Empty
    Public LoadSaveUnicode As Boolean = True
    Public EWSModePath As String = "__EWS-Mode__"
    Public fConfigureEWS As frmConfigure_EWS
    Public LastSucessFullADController As String = String.Empty
    Public myADcontroller As ewsADController
End Module
