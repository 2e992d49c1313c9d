''' <summary>
''' Settings for saving attachments, serialized by data contract, with every property given an
''' explicit starting value.
''' </summary>
<Serializable()>
<Runtime.Serialization.DataContract>
Public Class SaveAttachmentsActionParams
    <Runtime.Serialization.DataMember> Public Property SaveInlineAttachments As Boolean = False
    ''' <summary>
    ''' DataContractSerializer does not run constructors or property initializers. A member missing
    ''' from the serialized data therefore becomes Nothing, False or 0, not String.Empty or the
    ''' value written here.
    ''' </summary>
    <Runtime.Serialization.DataMember> Public Property PathToSave As String = String.Empty
    <Runtime.Serialization.DataMember> Public Property LinkPath As String = String.Empty
    <Runtime.Serialization.DataMember> Public Property AddTextLink As Boolean = False
    <Runtime.Serialization.DataMember> Public Property AddOnlyFolderLink As Boolean = False
    <Runtime.Serialization.DataMember> Public Property ShowFileSize As Boolean = False
    <Runtime.Serialization.DataMember> Public Property Position As AttachmentListPosition = AttachmentListPosition.Top
    <Runtime.Serialization.DataMember> Public Property Header As String = String.Empty
    <Runtime.Serialization.DataMember> Public Property MinAttachmentSize As Integer = 0
    <Runtime.Serialization.DataMember> Public Property OnlySaveAttachments As Boolean = False
End Class
