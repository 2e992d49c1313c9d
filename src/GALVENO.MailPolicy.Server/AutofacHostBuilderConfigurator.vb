Imports Autofac
Imports Topshelf.HostConfigurators
Imports Topshelf.Configurators
Imports Topshelf.Builders

''' <summary>
''' Make the Autofac container available in the Topshelf HostConfigurator
''' - see https://groups.google.com/forum/#!topic/topshelf-discuss/mrYVdCfNAco
'''   For other options ...
''' - see https://github.com/Topshelf/Topshelf/issues/140
'''   The recommended way to use IoC containers with Topshelf is to use the 
'''   AfterStartingService callback and configure a service locator with the 
'''   container. Avoid wiring up dependencies via IoC and instead wire up dependencies 
'''   via a service locator at runtime and if you are worried about using a static service 
'''   locator, you can use a simple one to register services and then create a nested 
'''   container when creating the service, where you fill it up with the service locator.
''' </summary>
''' <remarks>
''' Note that currently defining Autofac in code (ie not using xml config) does not 
''' understand a 'using' namespace and needs fully resolved classnames.
''' </remarks>
Public Class AutofacHostBuilderConfigurator
    Implements HostBuilderConfigurator

    Private Shared _lifetimeScope As ILifetimeScope
    Shared ReadOnly Property LifetimeScope As ILifetimeScope
        Get
            If _lifetimeScope Is Nothing Then
                _lifetimeScope = Program.BuildContainer()
            End If
            Return _lifetimeScope
        End Get
    End Property

    Public Sub New(lifetimeScope As ILifetimeScope)
        If lifetimeScope Is Nothing Then
            Throw New ArgumentNullException("lifetimeScope")
        End If
        _lifetimeScope = lifetimeScope
    End Sub

    Public Function Validate() As IEnumerable(Of ValidateResult) Implements HostBuilderConfigurator.Validate
        Return New List(Of ValidateResult)
    End Function

    Public Function Configure(builder As HostBuilder) As HostBuilder Implements HostBuilderConfigurator.Configure
        Return builder
    End Function

End Class
