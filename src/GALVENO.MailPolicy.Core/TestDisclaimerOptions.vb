''' <summary>
''' Serializable data contract carrying a sender, a recipient list, a subject and a body, plus
''' template and disclaimer text, so the set can travel as one object through binary or
''' data-contract serialization.
''' </summary>
<Serializable()> <Runtime.Serialization.DataContract()>
Public Class TestDisclaimerOptions
    <Runtime.Serialization.DataMember()>
    Public Property [From] As String
    <Runtime.Serialization.DataMember()>
    Public Property [To] As List(Of String)
    <Runtime.Serialization.DataMember()>
    Public Property Subject As String
    <Runtime.Serialization.DataMember()>
    Public Property Body As String
    <Runtime.Serialization.DataMember()>
    Public Property Template As String
    <Runtime.Serialization.DataMember()>
    Public Property Disclaimer As String
End Class
