Imports System.Runtime.CompilerServices
Imports Topshelf
Imports Topshelf.HostConfigurators

''' <summary>
''' The host settings Program and the message updater apply to Topshelf.
''' </summary>
Public Module HostConfiguratorExtensions
    ''' <summary>
    ''' Topshelf writes its own output through the program's log.
    ''' </summary>
    <Extension()>
    Public Sub UseMPLog(configurator As HostConfigurator)
        MPLogWriterFactory.Use()
    End Sub

    ''' <summary>
    ''' Runs the service in Topshelf's test host, which starts and stops it without a console.
    ''' </summary>
    <Extension()>
    Public Sub UseTestMode(configurator As HostConfigurator)
        configurator.UseTestHost()
    End Sub
End Module
