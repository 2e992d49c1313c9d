' Holds one mail event's timestamp, sender and recipient for serialization.
Imports System.Runtime.Serialization

<Serializable()>
<DataContract()>
Public Class MailFlowItem
    <DataMember()>
    Public Property DateTime() As DateTime

    <DataMember()>
    Public Property Sender() As String

    <DataMember()>
    Public Property Recipient() As String

End Class
