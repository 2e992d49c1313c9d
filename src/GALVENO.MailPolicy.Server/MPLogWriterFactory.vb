' Plugs the application's logging into Topshelf. Use registers a configurator whose factory gives
' Topshelf, for each name it asks for, an MPLogWriter around the logger LogManager returns for
' that name. Shutdown has nothing to release.
Imports GALVENO.MailPolicy.Core.Logging
Imports Topshelf.Logging

Public Class MPLogWriterFactory
    Implements LogWriterFactory

    Public Function [Get](name As String) As LogWriter Implements LogWriterFactory.Get
        Return New MPLogWriter(LogManager.GetLogger(name))
    End Function


    Public Sub Shutdown() Implements LogWriterFactory.Shutdown

    End Sub

    Public Shared Sub Use()
        HostLogger.UseLogger(New MPHostLoggerConfigurator)
    End Sub

    <Serializable>
    Public Class MPHostLoggerConfigurator
        Implements HostLoggerConfigurator

        Public Function CreateLogWriterFactory() As Topshelf.Logging.LogWriterFactory Implements Topshelf.Logging.HostLoggerConfigurator.CreateLogWriterFactory
            Return New MPLogWriterFactory
        End Function
    End Class

End Class
