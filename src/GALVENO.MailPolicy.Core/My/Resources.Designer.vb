Option Strict On
Option Explicit On

Imports System

Namespace My.Resources

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("GALVENO.MailPolicy.Core.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property

        Friend ReadOnly Property _And() As String
            Get
                Return ResourceManager.GetString("_And", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property _Or() As String
            Get
                Return ResourceManager.GetString("_Or", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Action_AddAttachments_Description() As String
            Get
                Return ResourceManager.GetString("Action_AddAttachments_Description", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Action_AddDisclaimer_Description() As String
            Get
                Return ResourceManager.GetString("Action_AddDisclaimer_Description", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Action_AddxHeader_Description() As String
            Get
                Return ResourceManager.GetString("Action_AddxHeader_Description", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Action_ArchiveMessage_Description() As String
            Get
                Return ResourceManager.GetString("Action_ArchiveMessage_Description", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Action_BlockMessage_Description() As String
            Get
                Return ResourceManager.GetString("Action_BlockMessage_Description", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Action_ChangeSender_Description() As String
            Get
                Return ResourceManager.GetString("Action_ChangeSender_Description", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Action_ConvertToHtml_Description() As String
            Get
                Return ResourceManager.GetString("Action_ConvertToHtml_Description", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Action_DeleteRange_Description() As String
            Get
                Return ResourceManager.GetString("Action_DeleteRange_Description", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Action_DeleteReadNotify_Description() As String
            Get
                Return ResourceManager.GetString("Action_DeleteReadNotify_Description", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Action_SendCopyOfOriginalMessage_Description() As String
            Get
                Return ResourceManager.GetString("Action_SendCopyOfOriginalMessage_Description", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Action_SendMessage_Description() As String
            Get
                Return ResourceManager.GetString("Action_SendMessage_Description", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ActionResult_Error() As String
            Get
                Return ResourceManager.GetString("ActionResult_Error", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ActionResult_MessageChanged() As String
            Get
                Return ResourceManager.GetString("ActionResult_MessageChanged", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ActionResult_Nothing() As String
            Get
                Return ResourceManager.GetString("ActionResult_Nothing", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ActionResult_PostAction() As String
            Get
                Return ResourceManager.GetString("ActionResult_PostAction", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property AddingAttachmentToMessage() As String
            Get
                Return ResourceManager.GetString("AddingAttachmentToMessage", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property BottomOfMessage() As String
            Get
                Return ResourceManager.GetString("BottomOfMessage", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Condition_BodyText_Description() As String
            Get
                Return ResourceManager.GetString("Condition_BodyText_Description", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Condition_BodyText_Description_Inverse() As String
            Get
                Return ResourceManager.GetString("Condition_BodyText_Description_Inverse", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Condition_EmptySubject_Description() As String
            Get
                Return ResourceManager.GetString("Condition_EmptySubject_Description", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Condition_EmptySubject_Description_Inverse() As String
            Get
                Return ResourceManager.GetString("Condition_EmptySubject_Description_Inverse", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Condition_HeaderContains_Description() As String
            Get
                Return ResourceManager.GetString("Condition_HeaderContains_Description", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Condition_HeaderContains_Description_Inverce() As String
            Get
                Return ResourceManager.GetString("Condition_HeaderContains_Description_Inverce", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Condition_MessageHasReadNotify_Description() As String
            Get
                Return ResourceManager.GetString("Condition_MessageHasReadNotify_Description", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Condition_MessageHasReadNotify_Description_Inverse() As String
            Get
                Return ResourceManager.GetString("Condition_MessageHasReadNotify_Description_Inverse", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Condition_MessageProcessTime_Description() As String
            Get
                Return ResourceManager.GetString("Condition_MessageProcessTime_Description", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Condition_MessageProcessTime_Description_Inverse() As String
            Get
                Return ResourceManager.GetString("Condition_MessageProcessTime_Description_Inverse", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Condition_RecipientInUserFilter_Description() As String
            Get
                Return ResourceManager.GetString("Condition_RecipientInUserFilter_Description", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Condition_RecipientInUserFilter_Description_Inverse() As String
            Get
                Return ResourceManager.GetString("Condition_RecipientInUserFilter_Description_Inverse", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Condition_SenderInUserFilter_Description() As String
            Get
                Return ResourceManager.GetString("Condition_SenderInUserFilter_Description", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Condition_SenderInUserFilter_Description_Inverse() As String
            Get
                Return ResourceManager.GetString("Condition_SenderInUserFilter_Description_Inverse", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Condition_SubjectText_Description() As String
            Get
                Return ResourceManager.GetString("Condition_SubjectText_Description", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Condition_SubjectText_Description_Inverse() As String
            Get
                Return ResourceManager.GetString("Condition_SubjectText_Description_Inverse", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ConditionResult_Error() As String
            Get
                Return ResourceManager.GetString("ConditionResult_Error", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ConditionResult_Match() As String
            Get
                Return ResourceManager.GetString("ConditionResult_Match", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ConditionResult_NotMatch() As String
            Get
                Return ResourceManager.GetString("ConditionResult_NotMatch", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Day_Friday() As String
            Get
                Return ResourceManager.GetString("Day_Friday", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Day_Monday() As String
            Get
                Return ResourceManager.GetString("Day_Monday", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Day_Saturday() As String
            Get
                Return ResourceManager.GetString("Day_Saturday", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Day_Sunday() As String
            Get
                Return ResourceManager.GetString("Day_Sunday", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Day_Thursday() As String
            Get
                Return ResourceManager.GetString("Day_Thursday", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Day_Tuesday() As String
            Get
                Return ResourceManager.GetString("Day_Tuesday", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Day_Wednesday() As String
            Get
                Return ResourceManager.GetString("Day_Wednesday", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property DeleteAttachmentFromHtmlDeleteRange() As String
            Get
                Return ResourceManager.GetString("DeleteAttachmentFromHtmlDeleteRange", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Direction_ExternallyReceived() As String
            Get
                Return ResourceManager.GetString("Direction_ExternallyReceived", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Direction_ExternallySent() As String
            Get
                Return ResourceManager.GetString("Direction_ExternallySent", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Direction_InternallyReceived() As String
            Get
                Return ResourceManager.GetString("Direction_InternallyReceived", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Direction_InternallySent() As String
            Get
                Return ResourceManager.GetString("Direction_InternallySent", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Direction_Routed() As String
            Get
                Return ResourceManager.GetString("Direction_Routed", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Direction_Unknown() As String
            Get
                Return ResourceManager.GetString("Direction_Unknown", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property EmailAdressesMatch() As String
            Get
                Return ResourceManager.GetString("EmailAdressesMatch", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property emailregex() As String
            Get
                Return ResourceManager.GetString("emailregex", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property EmptyUserFilter() As String
            Get
                Return ResourceManager.GetString("EmptyUserFilter", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Error_FailedToAddAttachment() As String
            Get
                Return ResourceManager.GetString("Error_FailedToAddAttachment", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Error_FailedToAddHtmlDisclaimer() As String
            Get
                Return ResourceManager.GetString("Error_FailedToAddHtmlDisclaimer", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Error_FailedToAddPlainTextDisclaimer() As String
            Get
                Return ResourceManager.GetString("Error_FailedToAddPlainTextDisclaimer", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Error_FailedToAddRtfDisclaimer() As String
            Get
                Return ResourceManager.GetString("Error_FailedToAddRtfDisclaimer", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ExceptIf() As String
            Get
                Return ResourceManager.GetString("ExceptIf", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FoundReadNotify() As String
            Get
                Return ResourceManager.GetString("FoundReadNotify", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property HtmlDisclaimerAdded() As String
            Get
                Return ResourceManager.GetString("HtmlDisclaimerAdded", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property InsideMessage() As String
            Get
                Return ResourceManager.GetString("InsideMessage", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Location_Domain() As String
            Get
                Return ResourceManager.GetString("Location_Domain", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Location_External() As String
            Get
                Return ResourceManager.GetString("Location_External", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Location_Local() As String
            Get
                Return ResourceManager.GetString("Location_Local", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MessageHasHtmlBody() As String
            Get
                Return ResourceManager.GetString("MessageHasHtmlBody", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MessageHasPlainTextBody() As String
            Get
                Return ResourceManager.GetString("MessageHasPlainTextBody", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MessageHasRtf() As String
            Get
                Return ResourceManager.GetString("MessageHasRtf", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Month_April() As String
            Get
                Return ResourceManager.GetString("Month_April", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Month_August() As String
            Get
                Return ResourceManager.GetString("Month_August", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Month_December() As String
            Get
                Return ResourceManager.GetString("Month_December", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Month_February() As String
            Get
                Return ResourceManager.GetString("Month_February", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Month_January() As String
            Get
                Return ResourceManager.GetString("Month_January", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Month_July() As String
            Get
                Return ResourceManager.GetString("Month_July", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Month_June() As String
            Get
                Return ResourceManager.GetString("Month_June", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Month_March() As String
            Get
                Return ResourceManager.GetString("Month_March", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Month_May() As String
            Get
                Return ResourceManager.GetString("Month_May", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Month_November() As String
            Get
                Return ResourceManager.GetString("Month_November", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Month_October() As String
            Get
                Return ResourceManager.GetString("Month_October", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Month_September() As String
            Get
                Return ResourceManager.GetString("Month_September", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PlainTextDisclaimerAdded() As String
            Get
                Return ResourceManager.GetString("PlainTextDisclaimerAdded", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PostActionResult_Error() As String
            Get
                Return ResourceManager.GetString("PostActionResult_Error", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PostActionResult_Success() As String
            Get
                Return ResourceManager.GetString("PostActionResult_Success", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property RangeDeletedHtmlBody() As String
            Get
                Return ResourceManager.GetString("RangeDeletedHtmlBody", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property RangeDeletedPlainTextBody() As String
            Get
                Return ResourceManager.GetString("RangeDeletedPlainTextBody", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property RangeDeletedRtfBody() As String
            Get
                Return ResourceManager.GetString("RangeDeletedRtfBody", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property RangeNotFoundHtmlBody() As String
            Get
                Return ResourceManager.GetString("RangeNotFoundHtmlBody", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property RangeNotFoundInPlainTextBody() As String
            Get
                Return ResourceManager.GetString("RangeNotFoundInPlainTextBody", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property RangeNotFoundRtfBody() As String
            Get
                Return ResourceManager.GetString("RangeNotFoundRtfBody", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property RecipientIsActiveDirectoryUser() As String
            Get
                Return ResourceManager.GetString("RecipientIsActiveDirectoryUser", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property RecipientIsInOU() As String
            Get
                Return ResourceManager.GetString("RecipientIsInOU", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property RecipientIsMemberOfActiveDirectoryGroup() As String
            Get
                Return ResourceManager.GetString("RecipientIsMemberOfActiveDirectoryGroup", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Recurrence_DailyUseInterval() As String
            Get
                Return ResourceManager.GetString("Recurrence_DailyUseInterval", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Recurrence_DailyWeekDay() As String
            Get
                Return ResourceManager.GetString("Recurrence_DailyWeekDay", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Recurrence_DailyWeekendDay() As String
            Get
                Return ResourceManager.GetString("Recurrence_DailyWeekendDay", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Recurrence_Effective() As String
            Get
                Return ResourceManager.GetString("Recurrence_Effective", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Recurrence_Monthly() As String
            Get
                Return ResourceManager.GetString("Recurrence_Monthly", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Recurrence_Never() As String
            Get
                Return ResourceManager.GetString("Recurrence_Never", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Recurrence_Time() As String
            Get
                Return ResourceManager.GetString("Recurrence_Time", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Recurrence_Until() As String
            Get
                Return ResourceManager.GetString("Recurrence_Until", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Recurrence_Weekly() As String
            Get
                Return ResourceManager.GetString("Recurrence_Weekly", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Recurrence_Yearly() As String
            Get
                Return ResourceManager.GetString("Recurrence_Yearly", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property RtfDisclaimerAdded() As String
            Get
                Return ResourceManager.GetString("RtfDisclaimerAdded", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property TopOfMessage() As String
            Get
                Return ResourceManager.GetString("TopOfMessage", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property UserFilterDescription_AdditionalFilters() As String
            Get
                Return ResourceManager.GetString("UserFilterDescription_AdditionalFilters", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property UserFilterDescription_EmailADGroupPart() As String
            Get
                Return ResourceManager.GetString("UserFilterDescription_EmailADGroupPart", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property UserFilterDescription_EmailADOrgUnit() As String
            Get
                Return ResourceManager.GetString("UserFilterDescription_EmailADOrgUnit", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property UserFilterDescription_EmailADUserPart() As String
            Get
                Return ResourceManager.GetString("UserFilterDescription_EmailADUserPart", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property UserFilterDescription_EmailMaskPart() As String
            Get
                Return ResourceManager.GetString("UserFilterDescription_EmailMaskPart", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property UserFilterDescription_StartPart() As String
            Get
                Return ResourceManager.GetString("UserFilterDescription_StartPart", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
