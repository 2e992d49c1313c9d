''' <summary>
''' Supplies the list of masks that mark mail as internal.
''' </summary>
Public Interface IInternalMailsProvider
    Function GetInternalMailMasks() As List(Of String)
End Interface
