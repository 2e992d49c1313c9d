Imports Autofac
Imports Autofac.Core
Imports GALVENO.MailPolicy.Core
Imports GALVENO.MailPolicy.Core.Logging
Imports System.Reflection

''' <summary>
''' A componet or module can be used to group related registrations in one place.
''' By default, if no other constraints are used, RegisterComponents will register all public
''' types in the assembly as their own services. Choose to only register the exported types that
''' implement an Interface. Specify two parameters to register only the types that implement that
''' interface.
''' </summary>
''' <remarks>Tried to make an autofac xml config file work - couldn't get it. Also can't work
''' out how to specifiy the web API controllers as well.
''' </remarks>
Public Class ComponentModule
    Inherits Autofac.Module

    Friend Shared Log As ILogger = LogManager.GetLogger("Server")

    Protected Overrides Sub Load(builder As ContainerBuilder)
        'Defer instantiation until .Resolve or injected into another component.
        builder.RegisterAssemblyTypes(GetType(ComponentModule).Assembly)

        'Registering a type with Autofac, the class is the implementing type.
        ' - Register a SingleInstance to register for Lifetime Scope - 
        '      https://github.com/autofac/Autofac/wiki/Lifetime-Scope for more info
        'Register classes 'As' an interface for containers and constructor injection
        builder.RegisterType(Of MessageProcessorProvider)().As(Of IMessageProcessorProvider)().SingleInstance()
        builder.RegisterType(Of MessageProcessorManager)().As(Of IMessageProcessorManager)().SingleInstance()
        builder.RegisterType(Of MessageUpdaterService)().As(Of IMessageUpdaterService)().SingleInstance()
        builder.RegisterType(Of MainService).SingleInstance()
        builder.RegisterType(Of ActiveDirectoryCacheService)().AsSelf().SingleInstance()
        builder.RegisterType(Of TransportAgentService)().As(Of ITransportAgentService)()
        builder.RegisterType(Of MessageProcessorService)().As(Of IMessageProcessorService)()

        builder.RegisterType(Of RuleAnalyser)().As(Of IRuleAnalyser)().SingleInstance()

        'Choose environment specific classes
        Log.Trace("Detecting environment")
        Log.Trace("x64:{0}", Exchange.Environment.Is64)
        Log.Trace("ExchangeVersion:{0}", Exchange.Environment.GetExchangeVersion())
        If Exchange.Environment.GetExchangeVersion().Major > 0 Then
            Log.Trace("Found Exchange {0}", Exchange.Environment.GetExchangeVersion())
            'Register the class which manipulates the exchange dll 'As' an interface for containers and constructor injection
            builder.RegisterType(Of Exchange.AgentManager)().As(Of ITransportAgentManager)().SingleInstance()
            builder.RegisterType(Of Exchange.ExchangeMessageSenderFactory)().As(Of IMessageSenderFactory)()
            builder.RegisterType(Of Exchange.ExchangeMessageUpdaterZip)().As(Of IMessageUpdater)()
            builder.RegisterType(Of Exchange.ExchangeServerQueueMonitor)().As(Of IServerQueueMonitor)().SingleInstance()

            'This object takes a long time to initialize - run initialisation now rather 
            'than first call to GetTransportRuleViewModels()
            Dim mimp As New Exchange.ExchangeInternalMailsProvider()
            mimp.GetInternalMailMasks()
            builder.RegisterInstance(Of IInternalMailsProvider)(mimp)
            'If the MSDTC is not running then the EDGEANDHUBTRANSPORT server role was 
            'installed after Exchange was installed. The ExchangeEnvironmentObject defaults
            ' to SMTP - fix it
            If Settings.Instance.ApplicationMode <> "EXCHANGE" Then
                Settings.Instance.ApplicationMode = "EXCHANGE"
                Settings.Save()
            End If
        Else
            If Smtp.Environment.IsSmtpServerInstalled Then
                builder.RegisterType(Of Smtp.AgentManager)().As(Of ITransportAgentManager)()
                builder.RegisterType(Of Smtp.SmtpMessageSenderFactory)().As(Of IMessageSenderFactory)()
                builder.RegisterType(Of Exchange.ExchangeMessageUpdaterZip)().As(Of IMessageUpdater)()
                builder.RegisterType(Of Smtp.SmtpServerQueueMonitor)().As(Of IServerQueueMonitor)().SingleInstance()

                'If the MSDTC is not running then the EDGEANDHUBTRANSPORT server role was 
                'uninstalled after Exchange was installed. The ExchangeEnvironmentObject defaults
                ' to SMTP - fix it
                If Settings.Instance.ApplicationMode <> "SMTP" Then
                    Settings.Instance.ApplicationMode = "SMTP"
                    Settings.Save()
                End If
            End If
        End If

        builder.RegisterType(Of ADControllerFactory)().As(Of IADControllerFactory)()

        'One AbortableThreadPool is used 
        builder.RegisterInstance(New ItemTracker(2000)).SingleInstance()
        builder.RegisterInstance(New AbortableThreadPool()).SingleInstance()
    End Sub

End Class
