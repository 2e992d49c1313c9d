''' <summary>
''' Lets a source add macros for one email or logon name to a MacroStringBuilder under a given
''' prefix, with a Boolean result.
''' </summary>
Public Interface IMacroStringBuilderProvider
	Function AppendMacros(ByVal builder As MacroStringBuilder, ByVal emailOrLogonName As String, ByVal macroPrefix As String) As Boolean
End Interface
