''' <summary>
''' Provide "dirty" check interface
''' </summary>
Public Interface IDirty
	ReadOnly Property IsDirty() As Boolean
End Interface
''' <summary>
''' IDirty only reports the state; this variant also lets holders set and reset it.
''' </summary>
Public Interface IMutableDirty
	Inherits IDirty
	Sub MakeDirty()
	Sub MakeClean()

End Interface
