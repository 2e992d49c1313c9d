' Adapts the application's ILogFactory and ILogger abstraction onto NLog. Each GetLogger call
' wraps a new NLog logger, and LogMessage formats the text, maps the level and forwards both.
#Region " Namespace imports "

Imports GALVENO.MailPolicy.Core.Logging

Imports LogLevel = GALVENO.MailPolicy.Core.Logging.LogLevel
Imports lvl = NLog.LogLevel

#End Region

Namespace Logging

    Public Class NLogFactory
        Implements ILogFactory

#Region " ILogFactory implementation "

        Public Function GetLogger(typeName As String) As ILogger Implements ILogFactory.GetLogger
            Return New NLogLogger(typeName)
        End Function

        Public Function GetLogger([type] As Type) As ILogger Implements ILogFactory.GetLogger
            Return New NLogLogger([type])
        End Function

#End Region

#Region " NLogLogger class "

        Public Class NLogLogger : Implements ILogger

#Region " Constructors "

            Private _log As NLog.Logger

            Public Sub New(typeName As String)
                Me._log = NLog.LogManager.GetLogger(typeName)
            End Sub

            Public Sub New(type As Type)
                ' Only the type's simple name is used, so same-named types in different namespaces
                ' share one NLog logger.
                Me._log = NLog.LogManager.GetLogger(type.Name)
            End Sub

#End Region

#Region " ILogger implementation "

            Public Sub LogMessage(level As LogLevel,
                                  exception As Exception,
                                  format As String,
                                  ParamArray args As Object()) Implements ILogger.LogMessage

                ' The message is formatted before the level is mapped, so arguments are formatted
                ' even when NLog then discards the event for a disabled level.
                Dim msg = LogManager.SafeFormat(format, args)
                ' Debug is the fallback, so any level value not matched below is logged as Debug.
                Dim lv As lvl = lvl.Debug
                Select Case level
                    Case LogLevel.Debug     : lv = lvl.Debug
                    Case LogLevel.Error     : lv = lvl.Error
                    Case LogLevel.Fatal     : lv = lvl.Fatal
                    Case LogLevel.Info      : lv = lvl.Info
                    Case LogLevel.Warn      : lv = lvl.Warn
                End Select

                ' The exception is attached only when one was passed.
                If exception Is Nothing _
                    Then Me._log.Log(lv, msg) _
                    Else Me._log.Log(lv, msg, exception)
            End Sub

#End Region

        End Class

#End Region

    End Class

End Namespace
