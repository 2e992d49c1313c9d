' Carries one message's update as a serializable data contract: its id, header text, property map,
' start time, sender and timestamped attempt records.
Imports System.Runtime.Serialization

<Serializable>
<DataContract>
Public Class UpdateMessageInfo

    ''' <summary>
    ''' Each new instance gets a fresh Guid unless Id is assigned.
    ''' </summary>
    <DataMember>
    Public Property Id As Guid = Guid.NewGuid
    <DataMember>
    Public Property Headers As String
    <DataMember>
    Public Property Properties As New Dictionary(Of String, String)
    <DataMember>
    Public Property StartTime As DateTime
    <DataMember>
    Public Property Sender As AddressItem
    <DataMember>
    Public Property Attempts As New Dictionary(Of DateTime, String)

End Class
