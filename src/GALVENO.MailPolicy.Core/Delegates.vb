''' <summary>
''' Declares callback signatures for queued work items and for post-action handlers.
''' </summary>
Public Delegate Function WorkItemCallback(state As Object) As Object

<Serializable> Public Delegate Sub PostActionDelegate(ByVal context As IPostActionContext, ByVal args As Object())
