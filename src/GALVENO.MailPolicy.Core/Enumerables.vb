''' <summary>
''' Defines shared enumerations for message processing outcomes, product kinds, message directions,
''' user roles in a message and queued work item status. Most carry DataContract and EnumMember
''' attributes so their values can pass through data contract serialization; WorkItemStatus has
''' neither. ProcessState and MessageDirection add alias names that reuse existing values, so code
''' using either naming reads the same numbers.
''' </summary>
<Serializable()> _
<Runtime.InteropServices.ComVisible(False)> _
<Runtime.Serialization.DataContractAttribute()> _
Public Enum ProcessState

    <Runtime.Serialization.EnumMemberAttribute()> _
    ReadyToProcessMessage

    <Runtime.Serialization.EnumMemberAttribute()> _
    LincenseExpired

    <Runtime.Serialization.EnumMemberAttribute()> _
    SkipMessage

    <Runtime.Serialization.EnumMemberAttribute()> _
    Processed

    <Runtime.Serialization.EnumMemberAttribute()> _
    ProcessFailed

    <Runtime.Serialization.EnumMemberAttribute()> _
    ServerNonOperational

    ' The names the server's message processing uses for the same states.
    Start = ReadyToProcessMessage
    ''' <summary>
    ''' Each alias below equals its target's number, e.g. OK and FinishProcess are both 3, so a
    ''' comparison or Select Case cannot tell them apart.
    ''' </summary>
    IsDemoMode = LincenseExpired
    Skip = SkipMessage
    OK = Processed
    FinishProcess = Processed
    [Error] = ProcessFailed
    ProcessInternalError = ProcessFailed

End Enum

<Runtime.Serialization.DataContractAttribute()> _
Public Enum ProductType
    <Runtime.Serialization.EnumMemberAttribute()> _
    MailPolicy
    <Runtime.Serialization.EnumMemberAttribute()> _
    Archive
    <Runtime.Serialization.EnumMemberAttribute()> _
    CISign
End Enum


''' <summary>
''' Flags: direction bits combine, e.g. InternallySent Or ExternallyReceived gives 9.
''' </summary>
<Flags()> _
<Runtime.Serialization.DataContractAttribute()> _
Public Enum MessageDirection

    <Runtime.Serialization.EnumMemberAttribute()> _
    Unknown = 0

    <Runtime.Serialization.EnumMemberAttribute()> _
    InternallySent = 1

    <Runtime.Serialization.EnumMemberAttribute()> _
    ExternallySent = 2

    <Runtime.Serialization.EnumMemberAttribute()> _
    InternallyReceived = 4

    <Runtime.Serialization.EnumMemberAttribute()> _
    ExternallyReceived = 8

    ''' <summary>
    ''' 15 is bits 1, 2, 4 and 8 together; it excludes Routed.
    ''' </summary>
    <Runtime.Serialization.EnumMemberAttribute()> _
    AllDirections = 15

    <Runtime.Serialization.EnumMemberAttribute()> _
    Routed = 64

    ' The names the server's rule processing uses for the same directions.
    None = Unknown
    Internal = InternallySent
    Out = ExternallySent
    Outgoing = ExternallySent
    Outbound = ExternallySent
    InFromUnknown = InternallyReceived
    OrganizationToInternal = InternallyReceived
    [In] = ExternallyReceived
    Incoming = ExternallyReceived
    Inbound = ExternallyReceived
    Transit = Routed
    ExternalToExternal = Routed
    External = Routed

End Enum

<Runtime.Serialization.DataContractAttribute()> _
Public Enum MessageUserType
    <Runtime.Serialization.EnumMemberAttribute()> _
    Sender

    <Runtime.Serialization.EnumMemberAttribute()> _
    Recipient

    <Runtime.Serialization.EnumMemberAttribute()> _
    DelegateSender
End Enum

''' <summary>
''' Not a data contract; values run from Completed as 0 to Aborted as 3.
''' </summary>
Public Enum WorkItemStatus
    Completed
    Queued
    Executing
    Aborted
End Enum
