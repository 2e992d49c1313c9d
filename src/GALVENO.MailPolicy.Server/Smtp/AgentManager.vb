Imports GALVENO.MailPolicy.Core.Logging

Namespace Smtp
    ''' <summary>
    ''' Installs and switches the IIS SMTP event sink through EventSinkTool.exe beside the program.
    ''' </summary>
    Public Class AgentManager
        Implements ITransportAgentManager

        ''' <summary>
        ''' These constants are handed to the tool as strings. The binding name is the same string
        ''' as the service name in SetupInstaller.
        ''' </summary>
        Public Const BindingName As String = "CIMailPolicy"
        Public Const SinkClass As String = "GALVENO.MailPolicy.SmtpSink"
        Public Const EventName As String = "OnArrival"
        Public Const Instance As String = "1"
        Public Const Priority As String = "24000"
        Private Shared ReadOnly Log As ILogger = LogManager.GetLogger("TransportAgentManager")
        ''' <summary>
        ''' The tool path is fixed when the manager is built, from Settings.AppPath.
        ''' </summary>
        Private ReadOnly _helper As New EventSinkHelper(IO.Path.Combine(Settings.AppPath, "EventSinkTool.exe"))

        ''' <summary>
        ''' A binding the tool can't report ("Unknown") counts as not installed.
        ''' </summary>
        Public Property Installed As Boolean Implements ITransportAgentManager.Installed
            Get
                Try
                    ' The returned state is ignored, because only whether the call throws matters.
                    ' An installed but disabled sink still counts as installed.
                    _helper.IsEnabledSink(BindingName, SinkClass)
                    Return True
                Catch ex As Exception
                    Log.Debug(ex, "Event sink is not installed")
                    Return False
                End Try
            End Get
            Set(value As Boolean)
                ' The getter is read first, so setting the current value does nothing and no
                ' second install or uninstall is attempted.
                If value = Installed Then Return
                If value Then
                    Log.Info("Installing SMTP event sink {0}", BindingName)
                    _helper.InstallSink(Instance, EventName, BindingName, SinkClass, Priority)
                Else
                    Log.Info("Uninstalling SMTP event sink {0}", BindingName)
                    _helper.UninstallSink(Instance, EventName, BindingName)
                End If
            End Set
        End Property

        Public Property Enabled As Boolean Implements ITransportAgentManager.Enabled
            Get
                Return IsEnabled
            End Get
            Set(value As Boolean)
                ' Unlike Installed, this setter calls Enable or Disable without first checking the
                ' current state.
                If value Then Enable() Else Disable()
            End Set
        End Property

        Public ReadOnly Property IsEnabled As Boolean Implements ITransportAgentManager.IsEnabled
            Get
                Try
                    ' A failure here is logged as a warning and read as disabled, so a sink that
                    ' is not installed reports False.
                    Return _helper.IsEnabledSink(BindingName, SinkClass)
                Catch ex As Exception
                    Log.Warn(ex, "Failed to get state of the SMTP event sink")
                    Return False
                End Try
            End Get
        End Property

        Public Sub Enable() Implements ITransportAgentManager.Enable
            Log.Info("Enabling SMTP event sink {0}", BindingName)
            ' Enable and Disable do not check Installed. Exceptions from the helper reach the
            ' caller.
            _helper.EnableSink(Instance, EventName, BindingName)
        End Sub

        Public Sub Disable() Implements ITransportAgentManager.Disable
            Log.Info("Disabling SMTP event sink {0}", BindingName)
            _helper.DisableSink(Instance, EventName, BindingName)
        End Sub
    End Class
End Namespace
