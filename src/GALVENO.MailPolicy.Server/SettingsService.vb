Imports GALVENO.MailPolicy.Core
Imports GALVENO.MailPolicy.Core.Filters
Imports ServiceStack.ServiceInterface

''' <summary>
''' ServiceStack checks this attribute before dispatch, so every Get and Put below runs only for an
''' authenticated session. Each method is chosen by its HTTP verb name and the type of its request
''' object, and most of them read or write one section of the shared Settings.Instance.
''' </summary>
<Authenticate()>
Public Class SettingsService
    Inherits Service

    ''' <summary>
    ''' Its Enabled flag is switched by the MailProcessingRequest handler and reported by the
    ''' TransportAgentRequest handler.
    ''' </summary>
    Private ReadOnly _taManager As ITransportAgentManager
    ''' <summary>
    ''' Used only to pick an available message processor for disclaimer tests.
    ''' </summary>
    Private ReadOnly _messageProcessorManager As IMessageProcessorManager

    Public Sub New(taManager As ITransportAgentManager, messageProcessorManager As IMessageProcessorManager)
        _taManager = taManager
        _messageProcessorManager = messageProcessorManager
    End Sub

    Public Function [Get](request As RulesRequest)
        Return Settings.Instance.Rules
    End Function

    Public Function [Get](request As WordFiltersRequest)
        Return Settings.Instance.WordFilters
    End Function

    Public Function [Get](request As UserFiltersRequest)
        Return Settings.Instance.UserFilters
    End Function

    ''' <summary>
    ''' Clear followed by AddRange replaces the stored rules with exactly the request's list, so
    ''' sending an empty list removes all rules. Save then writes the whole settings object in one
    ''' step.
    ''' </summary>
    Public Function [Put](request As RulesRequest)
        Settings.Instance.Rules.Clear()
        Settings.Instance.Rules.AddRange(request.Data)
        Settings.Save()

        ' Calls the Get overload for the same request type, so the response is the stored list
        ' after the save rather than the request's own data.
        Return [Get](request)
    End Function

    Public Function [Put](request As WordFiltersRequest)
        Settings.Instance.WordFilters.Clear()
        Settings.Instance.WordFilters.AddRange(request.Data)
        Settings.Save()

        Return [Get](request)
    End Function

    Public Function [Put](request As UserFiltersRequest)
        Settings.Instance.UserFilters.Clear()
        Settings.Instance.UserFilters.AddRange(request.Data)
        Settings.Save()

        Return [Get](request)
    End Function

    ''' <summary>
    ''' Passes both passwords to SetAdminPassword and returns its result unchanged. Unlike the other
    ''' Put methods, this one does not call Settings.Save itself.
    ''' </summary>
    Public Function [Put](request As ChangeLoginRequest)
        Return Settings.Instance.SetAdminPassword(request.OldPassword, request.NewPassword)
    End Function

    ''' <summary>
    ''' Copies eight separate settings fields into one DTO. The matching Put writes the same eight
    ''' fields back, so a new reporting field has to be added in both places.
    ''' </summary>
    Public Function [Get](request As ReportingOptionsRequest)
        Return New ReportingOptions() With {
            .ErrorReportEmail = Settings.Instance.ErrorReportEmail,
            .ReportEmail = Settings.Instance.ReportEmail,
            .ReportFromEmail = Settings.Instance.ReportFromEmail,
            .ReportOnlySenders = Settings.Instance.ReportOnlySenders,
            .ReportOnlySendersEnabled = Settings.Instance.ReportOnlySendersEnabled,
            .ReportPerMessage = Settings.Instance.ReportPerMessage,
            .ReportsAttachOriginal = Settings.Instance.ReportsAttachOriginal,
            .SendReports = Settings.Instance.SendReports
        }
    End Function

    Public Function [Put](request As ReportingOptionsRequest)
        ' All fields are assigned before the single Save, so the file is written once with the
        ' full set of changes.
        Settings.Instance.ErrorReportEmail = request.Data.ErrorReportEmail
        Settings.Instance.ReportEmail = request.Data.ReportEmail
        Settings.Instance.ReportFromEmail = request.Data.ReportFromEmail
        Settings.Instance.ReportOnlySenders = request.Data.ReportOnlySenders
        Settings.Instance.ReportOnlySendersEnabled = request.Data.ReportOnlySendersEnabled
        Settings.Instance.ReportPerMessage = request.Data.ReportPerMessage
        Settings.Instance.ReportsAttachOriginal = request.Data.ReportsAttachOriginal
        Settings.Instance.SendReports = request.Data.SendReports

        Settings.Save()

        Return [Get](request)
    End Function

    ''' <summary>
    ''' The DTO field Processes maps to the QueueCount setting. The two names differ, but they hold
    ''' the same value.
    ''' </summary>
    Public Function [Get](request As SystemOptionsRequest)
        Return New SystemOptions() With {
            .Processes = Settings.Instance.QueueCount
        }
    End Function

    Public Function [Put](request As SystemOptionsRequest)
        Settings.Instance.QueueCount = request.Data.Processes

        Settings.Save()

        Return [Get](request)
    End Function

    ''' <summary>
    ''' SchemaUserDomainController is read from SchemaMachine, and the Put below writes it back
    ''' there.
    ''' </summary>
    Public Function [Get](request As ActiveDirectoryOptionsRequest)
        Return New ActiveDirectoryOptions() With {
            .SchemaUserDomainController = Settings.Instance.SchemaMachine,
            .InternalEmails = Settings.Instance.InternalEmails,
            .ADRoots = Settings.Instance.ADRoots,
            .SchemaUser = Settings.Instance.SchemaUser,
            .SchemaUserDomain = Settings.Instance.SchemaUserDomain,
            .MaxDistribGroupMembersCount = Settings.Instance.MaxDistribGroupMembersCount,
            .SchemaUserPassword = Settings.Instance.SchemaUserPassword
        }
    End Function

    Public Function [Get](request As DisclaimerOptionsRequest)
        Return Settings.Instance.DisclaimerOptions
    End Function

    Public Function [Put](request As DisclaimerOptionsRequest)
        Settings.Instance.DisclaimerOptions = request.Data

        Settings.Save()

        Return [Get](request)
    End Function

    Public Function [Put](request As ActiveDirectoryOptionsRequest)
        ' ADRoots and InternalEmails are replaced wholesale with Clear and AddRange, while the
        ' scalar fields are simply overwritten.
        Settings.Instance.ADRoots.Clear()
        Settings.Instance.ADRoots.AddRange(request.Data.ADRoots)
        Settings.Instance.InternalEmails.Clear()
        Settings.Instance.InternalEmails.AddRange(request.Data.InternalEmails)
        Settings.Instance.SchemaUser = request.Data.SchemaUser
        Settings.Instance.SchemaUserDomain = request.Data.SchemaUserDomain
        Settings.Instance.SchemaUserPassword = request.Data.SchemaUserPassword
        Settings.Instance.MaxDistribGroupMembersCount = request.Data.MaxDistribGroupMembersCount
        Settings.Instance.SchemaMachine = request.Data.SchemaUserDomainController

        Settings.Save()

        Return [Get](request)
    End Function

    Public Function [Get](request As LicensingOptionsRequest)
        Return New LicensingOptions() With {
            .LicensedMaintenanceDate = Settings.Instance.LicensedMaintenanceDate,
            .LicensedMaintenanceDuration = Settings.Instance.LicensedMaintenanceDuration,
            .LicensedProductType = Settings.Instance.LicensedProductType,
            .LicensedQuantity = Settings.Instance.LicensedQuantity,
            .LicensedSerial = Settings.Instance.LicensedSerial,
            .LicensedUser = Settings.Instance.LicensedUser,
            .IsDemoMode = Settings.Instance.IsDemoMode,
            .IsSupportExpired = Settings.Instance.IsSupportExpired,
            .IsTrialVersion = Settings.Instance.IsTrialVersion,
            .MaxVersionToSupport = Settings.Instance.MaxVersionToSupport,
            .TrialDaysLeft = Settings.Instance.TrialDaysLeft,
            .ValidToDate = Settings.Instance.ValidToDate
        }
    End Function

    Public Function [Put](request As LicensingOptionsRequest)
        ' Only the serial, user, quantity, maintenance date, maintenance duration and product type
        ' are passed on. The other licensing fields shown by Get are not taken from the request.
        ' Any result of TryRegister is ignored, so the caller learns the outcome from the
        ' licensing state that Get returns.
        Settings.Instance.TryRegister(request.Data.LicensedSerial, request.Data.LicensedUser, request.Data.LicensedQuantity, request.Data.LicensedMaintenanceDate, request.Data.LicensedMaintenanceDuration, request.Data.LicensedProductType)

        Return [Get](request)
    End Function

    Public Function [Get](request As ExchangeOptionsRequest)
        Return New ExchangeOptions() With {
            .AutoDiscoverUrl = Settings.Instance.AutoDiscoverUrl
        }
    End Function

    Public Function [Put](request As ExchangeOptionsRequest)
        Settings.Instance.AutoDiscoverUrl = request.Data.AutoDiscoverUrl

        Settings.Save()

        Return [Get](request)
    End Function

    Public Function [Put](request As core.MailProcessingRequest)
        ' Sets the transport agent flag directly instead of through Settings, so no Save is made.
        ' The value read back after the assignment is returned so the client sees the state that
        ' actually took effect.
        _taManager.Enabled = request.Enabled

        Return _taManager.Enabled
    End Function

    ''' <summary>
    ''' Clears the ServerDb counters that the ServerInfoRequest handler reports. Because this is a
    ''' Sub, no body is returned.
    ''' </summary>
    Public Sub [Put](request As core.ResetStatisticsRequest)
        ServerDb.Reset()
    End Sub

    Public Function [Put](request As SettingsRequest)
        ' The third argument combines two SettingsItems flags with a bitwise Or, which limits the
        ' import to rules and user filters. The Replace value from the request is passed through
        ' unchanged. The response is the full export produced by the Get overload for
        ' SettingsRequest.
        Settings.Instance.ImportSettingsFromXml(request.Data, request.Replace, Settings.SettingsItems.Rules Or Settings.SettingsItems.UserFilters)

        Return [Get](request)
    End Function

    Public Function [Get](request As core.MailFlowItemsRequest) As List(Of MailFlowItem)
        ' ToList copies the items into a new list at call time, so the response is a snapshot of
        ' MailFlowItems at that moment.
        Return MessageProcessor2.MailFlowItems.ToList()
    End Function

    Public Function [Get](request As SettingsRequest)
        Return Settings.Instance.ExportSettingsToXml()
    End Function

    Public Function [Put](request As core.TestDisclaimerRequest) As Boolean
        ' Runs the disclaimer test on the request data using whichever processor the manager
        ' reports as available, and returns its Boolean result.
        Return _messageProcessorManager.GetAvailableMessageProcessor.TestDisclaimer(request.Data)
    End Function

    Public Function [Get](request As TransportAgentRequest) As Object
        Return New TransportAgentInfo() With {
            .IsMailProcessingEnabled = _taManager.Enabled
        }
    End Function

    ''' <summary>
    ''' Groups the ServerDb counters by kind: processed, failed and skipped. Each kind comes as a
    ''' total, a last-hour count and a last-24-hour count, and they are shown together with the
    ''' application version and the machine name.
    ''' </summary>
    Public Function [Get](request As ServerInfoRequest) As Object
        Try
            Return New ServerInfo() With {
                .ApplicationVersion = Settings.ApplicationVersion,
                .ServerName = System.Environment.MachineName,
                .Statistics = New StatisticsInfo() With {
                    .ProcessedMessages = ServerDb.Processed,
                    .ProcessedMessagesHour = ServerDb.ProcessedHour,
                    .ProcessedMessages24Hour = ServerDb.Processed24Hour,
                    .Errors = ServerDb.Failed,
                    .ErrorsHour = ServerDb.FailedHour,
                    .Errors24Hour = ServerDb.Failed24Hour,
                    .SkippedMessages = ServerDb.Skipped,
                    .SkippedMessagesHour = ServerDb.SkippedHour,
                    .SkippedMessages24Hour = ServerDb.Skipped24Hour
                }
            }
        Catch ex As Exception
            ' A bare Throw rethrows the caught exception with its original stack trace.
            Throw
        End Try
    End Function
End Class
