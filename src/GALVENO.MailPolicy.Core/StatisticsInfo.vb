' Serializable data contract of nullable message counters: processed, error and skipped totals,
' each with hour and 24-hour variants. Because every counter is nullable, an unset value stays
' distinct from zero.
Imports System.Runtime.Serialization

<DataContract()>
Public Class StatisticsInfo
    <DataMember()>
    Public Property ProcessedMessages As Long?
    <DataMember()>
    Public Property Errors As Long?
    <DataMember()>
    Public Property SkippedMessages As Long?
    <DataMember()>
    Public Property ProcessedMessagesHour As Long?
    <DataMember()>
    Public Property ErrorsHour As Long?
    <DataMember()>
    Public Property SkippedMessagesHour As Long?
    <DataMember()>
    Public Property ProcessedMessages24Hour As Long?
    <DataMember()>
    Public Property Errors24Hour As Long?
    <DataMember()>
    Public Property SkippedMessages24Hour As Long?
End Class
