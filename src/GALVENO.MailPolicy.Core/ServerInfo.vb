' Data contracts carrying server details and the transport agent's mail-processing flag, read by
' ApiServer.GetServerInfo and GetTransportAgentInfo.
Imports System.Runtime.Serialization

<DataContract>
Public Class ServerInfo
    <DataMember>
    Public Property Statistics As StatisticsInfo
    <DataMember>
    Public Property ApplicationVersion As String
    <DataMember>
    Public Property ServerName As String
End Class

<DataContract>
Public Class TransportAgentInfo
    <DataMember>
    Public Property IsMailProcessingEnabled As Boolean
End Class
