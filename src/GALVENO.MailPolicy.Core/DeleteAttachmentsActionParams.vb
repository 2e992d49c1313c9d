' Carries attachment-deletion settings, serializable by both classic and data-contract
' serializers.
Imports System.Runtime.Serialization

<Serializable>
<DataContract>
Public Class DeleteAttachmentsActionParams

    ''' <summary>
    ''' DataContractSerializer skips constructors, so these defaults hold only for instances created
    ''' in code.
    ''' </summary>
    Sub New()
        SaveInlineAttachments = False
        PathToSave = String.Empty
        Position = AttachmentListPosition.Top
        Header = String.Empty
    End Sub

    <DataMember>
    Public Property SaveInlineAttachments As Boolean

    <DataMember>
    Public Property PathToSave As String

    <DataMember>
    Public Property Position As AttachmentListPosition

    <DataMember>
    Public Property Header As String

End Class
