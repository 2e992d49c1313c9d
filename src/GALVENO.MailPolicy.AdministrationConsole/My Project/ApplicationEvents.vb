Imports System.IO

Namespace My

    ''' <summary>
    ''' The members the forms ask of My.Application: the main form typed as such, the folders and the
    ''' settings in use.
    ''' </summary>
    Partial Friend Class MyApplication

        ''' <summary>
        ''' Cache behind Settings. It is filled from Server.Settings.Instance on the first read. A
        ''' set replaces it, so later reads return the assigned object rather than the shared
        ''' instance.
        ''' </summary>
        Private _settings As Server.Settings

        Public Shadows ReadOnly Property MainForm As MainForm
            Get
                ' TryCast gives Nothing, rather than throwing, when the startup form is not a
                ' MainForm.
                Return TryCast(MyBase.MainForm, MainForm)
            End Get
        End Property

        Public Property Settings As Server.Settings
            Get
                If _settings Is Nothing Then _settings = Server.Settings.Instance
                Return _settings
            End Get
            Set(value As Server.Settings)
                _settings = value
            End Set
        End Property

        Public ReadOnly Property SettingsPath As String
            Get
                Return Server.Settings.SettingsPath
            End Get
        End Property

        Public ReadOnly Property LogPath As String
            Get
                Return Server.Settings.LogsPath
            End Get
        End Property

        Public ReadOnly Property DisclaimerOptions As DisclaimerOptions
            Get
                ' Each read fills an empty or null Path with Server.Settings.DisclaimerPath, which
                ' writes into the settings object itself. A Path that is already set is kept.
                If String.IsNullOrEmpty(Settings.DisclaimerOptions.Path) Then Settings.DisclaimerOptions.Path = Server.Settings.DisclaimerPath
                Return Settings.DisclaimerOptions
            End Get
        End Property

        Private Sub MyApplication_Startup(sender As Object, e As ApplicationServices.StartupEventArgs) Handles Me.Startup
            ' The XML settings file is read from the settings folder only when it exists; without
            ' it cisXMLReader is never called.
            Dim iniFile = Path.Combine(SettingsPath, "GALVENO-Sign.xml")
            If File.Exists(iniFile) Then cisXMLReader(iniFile)
        End Sub
    End Class
End Namespace
